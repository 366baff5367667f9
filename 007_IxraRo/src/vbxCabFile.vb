''' <summary>
''' Builds and reads Windows cabinet files. MakeCab writes a makecab directive file listing source
''' paths and their names inside the cabinet, runs makecab through CMD, and reports success from the
''' exit code. All three temporary files are deleted in its Finally block. ExtractFile unpacks named
''' files through the ExtractFiles export of advpack.dll, treating a zero result as success.
''' </summary>
Public Class vbxCabFile
  Private mFolderSizeThreshold As Integer = 1000000
  Private Declare Function osExtractFiles Lib "advpack.dll" Alias "ExtractFiles" (ByVal pszCabName As String, ByVal pszExpandDir As String, ByVal dwFlags As Integer, ByVal pszFileList As String, ByVal lpReserved As Integer, ByVal dwReserved As Integer) As Integer
  Public Property FolderSizeThreshold() As Integer
    Get
      Return Me.mFolderSizeThreshold
    End Get
    Set(ByVal value As Integer)
      Me.mFolderSizeThreshold = value
    End Set
  End Property

  ''' <summary>
  ''' The single file is stored in the cabinet under the name "f". A path containing a tab makes the
  ''' two lists differ in length, so the result is False.
  ''' </summary>
  Public Function MakeCab_WithOneFile(ByVal pathCabFile As String,
                                       ByVal pathFile As String) As Boolean

    Return Me.MakeCab(pathCabFile, pathFile, "f")
  End Function

  Public Function MakeCab(ByVal pathCabFile As String,
                         ByVal pathFile_List As String,
                         ByVal FilenameInCab_List As String) As Boolean
    Dim tempDdfName As String = Nothing
    Dim tempInfName As String = Nothing
    Dim tempRptName As String = Nothing

    Try
      ' The inf and report files are passed to makecab as InfFileName and RptFileName, and the
      ' Finally block removes them.
      tempInfName = System.IO.Path.GetTempFileName()
      tempRptName = System.IO.Path.GetTempFileName()

      If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(pathCabFile)) Then
        MsgBox("Folgender Pfad muss existieren:" & vbNewLine & System.IO.Path.GetDirectoryName(pathCabFile), MsgBoxStyle.Critical)
        Return False
      End If
      If String.IsNullOrEmpty(pathFile_List) Then
        Return False
      End If

      ' Both lists are split on tabs and paired by index. They must have the same number of
      ' entries, otherwise the result is False.
      Dim aFile As String() = Split(pathFile_List, vbTab)
      Dim aFileName As String() = Split(FilenameInCab_List, vbTab)
      Dim i As Long
      If UBound(aFile) <> UBound(aFileName) Then
        Return False
      End If

      Dim s As String
      s = ""
      ' With DiskDirectory1 empty, the quoted full path in CabinetName1 decides where the cabinet
      ' is written.
      s &= ".Set DiskDirectory1=""""" + vbNewLine
      s &= ".Set CabinetName1=""" + pathCabFile + """" + vbNewLine
      s &= ".Set MaxDiskSize=0" + vbNewLine
      ' Format with an empty pattern writes the threshold as a plain number, for example
      ' "1000000".
      s &= ".Set FolderSizeThreshold=" & Format(Me.FolderSizeThreshold, "") & vbNewLine
      s &= ".Set CompressionType=LZX" + vbNewLine
      s &= ".Set CompressionMemory=21" + vbNewLine
      s &= ".Set InfFileName=""" + tempInfName + """" + vbNewLine
      s &= ".Set RptFileName=""" + tempRptName + """" + vbNewLine
      For i = 0 To UBound(aFile)
        ' Each directive line holds the quoted source path followed by the quoted name inside the
        ' cabinet.
        s &= """" & aFile(i) & """ """ & aFileName(i) & """" + vbNewLine
      Next i

      'Datei speichern

      tempDdfName = System.IO.Path.GetTempFileName()
      ' makecab reads the directive file in the system's code page (ANSI), not as UTF-8.
      System.IO.File.WriteAllText(tempDdfName, s, System.Text.Encoding.Default)

      Dim errorDir As String = "C:\Temp\CabDiagnose"
      Dim shellResult As Integer
      Dim shellArguments As String
      ' When this folder exists, the directives and makecab's output are kept there. Otherwise the
      ' output is discarded.
      If System.IO.Directory.Exists(errorDir) = True Then
        System.IO.File.WriteAllText(errorDir & "\MakeCabParameter.txt", s)
        shellArguments = "/C makecab /F """ & tempDdfName & """ >" & errorDir & "\MakeCabError.txt"
      Else
        shellArguments = "/C makecab /F """ & tempDdfName & """ >nul"
      End If
      ' CMD ends with makecab's exit code, 0 once the cabinet is made. A makecab still running
      ' after 1,800,000 ms (30 minutes), or any other exit code, gives False.
      Using shellProcess As Process = Process.Start(New ProcessStartInfo("CMD", shellArguments) With {.UseShellExecute = False, .CreateNoWindow = True})
        If Not shellProcess.WaitForExit(1800000) Then Return False
        shellResult = shellProcess.ExitCode
      End Using
      If shellResult <> 0 Then
        Return False
      Else
        Return True
      End If

    Catch ex As Exception
      ' Any exception, such as a failure to start CMD or to write a temp file, yields False. The
      ' Finally block still runs.
      Return False
    Finally

      ' The names are checked because an exception may happen before a temp file has been created.
      If Not String.IsNullOrEmpty(tempDdfName) Then
        If System.IO.File.Exists(tempDdfName) Then
          System.IO.File.Delete(tempDdfName)
        End If
      End If
      If Not String.IsNullOrEmpty(tempInfName) Then
        If System.IO.File.Exists(tempInfName) Then
          System.IO.File.Delete(tempInfName)
        End If
      End If
      If Not String.IsNullOrEmpty(tempRptName) Then
        If System.IO.File.Exists(tempRptName) Then
          System.IO.File.Delete(tempRptName)
        End If
      End If
    End Try

  End Function
  Public Function ExtractFile(ByVal pathCabFile As String,
                              ByVal FilenameInCab As String,
                              ByVal ExpandFolder As String) As Boolean
    Try
      Dim iFlagAdvpack As Integer = 0
      ' FilenameInCab is passed as the file list to extract, and ExpandFolder is the target
      ' folder.
      If osExtractFiles(pathCabFile, ExpandFolder, iFlagAdvpack, FilenameInCab, 0, 0) = 0 Then
        Return True
      Else
        Return False
      End If

    Catch ex As Exception
      Return False
    End Try
  End Function
End Class
