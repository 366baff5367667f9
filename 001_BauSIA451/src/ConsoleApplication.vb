''' <summary>
''' Reads a parameter file, runs one of four modes chosen by its first line, and writes a result
''' text to the configured error file. p_Parameter must run first: it fills every private field, and
''' Main only reads them. Modes 1 and 2 call clsConvert.Convert with the data file and exchange file
''' in opposite order, then write a status line with the elapsed time. Modes 3 and 4 pick an import
''' class by the exchange file's extension and write the feedback text it returns.
''' </summary>
Public Class ConsoleApplication

    ''' <summary>
    ''' Mode number 1 to 4, taken from the position of the first-line keyword in p_Parameter.
    ''' </summary>
    Private AppFunktion As Integer
    Private DateiFormat As String
    Private Detailmengen As String
    Private PBXFDatei As String
    Private Austauschdatei As String
    Private SMEDatei As String
    Private KAGDatei As String
    Private EGLDatei As String
    Private Fehlerdatei As String

    Public Sub Main()

        Try
            ' Timer gives seconds since midnight as a Double; it is subtracted from ReadyTime for
            ' the elapsed time.
            Dim ThisTime As Double = DateAndTime.Timer

            ' If validation fails, the method ends without writing anything.
            If p_Parameter() = False Then
                Exit Sub
            End If

            Dim rueck As Integer
            If AppFunktion = 1 Then
                Dim x As New clsConvert
                ' Mode 1 passes the data file as the first argument and the exchange file as the
                ' second.
                rueck = x.Convert(PBXFDatei, Austauschdatei, Detailmengen, Fehlerdatei, SMEDatei, KAGDatei, EGLDatei)
            ElseIf AppFunktion = 2 Then
                Dim x As New clsConvert
                ' Mode 2 calls the same Convert with those first two arguments swapped.
                rueck = x.Convert(Austauschdatei, PBXFDatei, Detailmengen, Fehlerdatei, SMEDatei, KAGDatei, EGLDatei)
            ElseIf AppFunktion = 3 Then
                ' The extension is uppercased, so ".crbx" also matches.
                Dim Extension As String = IO.Path.GetExtension(Austauschdatei).ToUpper()
                If Extension = ".01S" Then
                    Dim x As New clsIfA92_SIA451
                    Dim Feedback As String = x.Importdatei_AlleNormPosVar(Austauschdatei)
                    IO.File.WriteAllText(Fehlerdatei, Feedback)
                ElseIf Extension = ".CRBX" Then
                    Dim x As New clsIfA18_SIA451
                    Dim Feedback As String = x.Importdatei_AlleNormPosVar(Austauschdatei)
                    IO.File.WriteAllText(Fehlerdatei, Feedback)
                End If
                ' Leaving here skips the status line below, so the error file keeps the feedback
                ' text.
                Exit Sub
            ElseIf AppFunktion = 4 Then
                Dim Extension As String = IO.Path.GetExtension(Austauschdatei).ToUpper()
                If Extension = ".01S" Then
                    ' For ".01S" this mode writes nothing.
                    Exit Sub
                ElseIf Extension = ".CRBX" Then
                    Dim x As New clsIfA18_SIA451
                    Dim Feedback As String = x.Importdatei_AlleDetailmengen(Austauschdatei)
                    IO.File.WriteAllText(Fehlerdatei, Feedback)
                End If
                Exit Sub
            End If

            Dim ReadyTime As Double = DateAndTime.Timer()
            Dim INFO As String
            If rueck <> 0 Then
                INFO = "Error " & rueck
            Else
                INFO = "OK"
            End If
            ' For example, rueck = 0 and 1.23456 seconds give "OK   [1.235s]".
            INFO = INFO & "   [" & Format((ReadyTime - ThisTime), "0.000") & "s]"

            IO.File.WriteAllText(Fehlerdatei, INFO)

        Catch ex As Exception
        End Try

    End Sub

    Private Function p_Parameter() As Boolean
        Try
            Dim Parameterdatei As String
            Dim Argumente As ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
            If Argumente.Count = 1 Then
                Parameterdatei = Argumente(0)
                If My.Computer.FileSystem.FileExists(Parameterdatei) = False Then
                    Return False
                End If
            Else
                If My.Application.ProgramTestMode = True Then
                    Parameterdatei = "C:\Users\Developer\AppData\Local\Vendor\Bau\SIA451\parameter.ini"
                    If My.Computer.FileSystem.FileExists(Parameterdatei) = False Then
                        Diagnostics.Debugger.Break()
                        Return False
                    End If
                Else
                    Return False
                End If
            End If

            Argumente = Nothing

            ' Lines are split on CRLF only, so keys are found only on lines ending with CRLF.
            Dim Zeilen() As String = Split(My.Computer.FileSystem.ReadAllText(Parameterdatei), vbCrLf)
            ' Index 0 holds Nothing, so each keyword's index equals its mode number: "export" is 1
            ' and "infodq" is 4. An unknown keyword gives -1 and is rejected.
            AppFunktion = Array.IndexOf({Nothing, "export", "import", "info", "infodq"}, Zeilen(0).ToLower())
            If AppFunktion < 1 Then
                Return False
            End If

            Fehlerdatei = p_ParameterItem("Errorfile", Zeilen)
            ' An error file that already exists stops the run, so every run needs a new error file
            ' path.
            If My.Computer.FileSystem.FileExists(Fehlerdatei) Then
                Return False
            End If

            DateiFormat = p_ParameterItem("ExchangeFormat", Zeilen).ToUpper()
            Detailmengen = p_ParameterItem("DetailQuantityGroups", Zeilen)
            PBXFDatei = p_ParameterItem("DataFile", Zeilen)
            Austauschdatei = p_ParameterItem("ExchangeFile", Zeilen)
            SMEDatei = p_ParameterItem("SMEFile", Zeilen)
            KAGDatei = p_ParameterItem("KAGFile", Zeilen)
            EGLDatei = p_ParameterItem("EGLFile", Zeilen)

            Select Case AppFunktion
                Case 1
                    ' Export needs the format to be ".01S" or ".CRBX" and the exchange file
                    ' extension to equal it. The data file must exist and the exchange file must
                    ' not.
                    If Array.IndexOf({".01S", ".CRBX"}, DateiFormat.ToUpper()) = -1 Then
                        Return False
                    ElseIf IO.Path.GetExtension(Austauschdatei).ToUpper() <> DateiFormat Then
                        Return False
                    ElseIf My.Computer.FileSystem.FileExists(PBXFDatei) = False Then
                        Return False
                    ElseIf My.Computer.FileSystem.FileExists(Austauschdatei) = True Then
                        Return False
                    End If
                Case 2
                    ' Import reverses this: the exchange file must exist and the data file must
                    ' not. Neither mode overwrites an existing file.
                    If My.Computer.FileSystem.FileExists(Austauschdatei) = False Then
                        Return False
                    ElseIf My.Computer.FileSystem.FileExists(PBXFDatei) = True Then
                        Return False
                    End If
                Case 3
                    If My.Computer.FileSystem.FileExists(Austauschdatei) = False Then
                        Return False
                    End If
                Case 4
                    If My.Computer.FileSystem.FileExists(Austauschdatei) = False Then
                        Return False
                    End If
            End Select

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the text after the first "=" on the first line that starts with "Name=", ignoring
    ''' case. For example, "DataFile=C:\a=b" gives "C:\a=b". A missing key gives an empty string.
    ''' </summary>
    Private Function p_ParameterItem(Parameter As String, Zeilen() As String) As String
        Dim item As String = Parameter & "="
        For Each z As String In Zeilen
            If z.StartsWith(item, StringComparison.CurrentCultureIgnoreCase) Then
                Return z.Substring(z.IndexOf("=") + 1)
            End If
        Next
        Return ""
    End Function

End Class
