''' <summary>
''' Catalogue files of the window's mode (.cc1.bin), written and read only by IxraRo: like the
''' production .cc2 (p_CC2File_Save) a zip archive with the one entry "f" (UTF-8 text) whose first
''' four bytes hold "CC1 " instead of the zip signature.
''' </summary>
Public Class clsLANLAVIKFileCatalogue

    ''' <summary>Writes (or overwrites) the catalogue file; 0 = OK, 1 = error.</summary>
    Public Function LANLAVIKFileCat_Save(ByVal Datei As String, ByVal Inhalt As String) As Integer
        Try
            Dim bytes() As Byte
            Using ms As New IO.MemoryStream()
                Using zip As New IO.Compression.ZipArchive(ms, IO.Compression.ZipArchiveMode.Create, True)
                    Using bw As New IO.BinaryWriter(zip.CreateEntry("f").Open())
                        bw.Write(Text.Encoding.UTF8.GetBytes(Inhalt))
                    End Using
                End Using
                bytes = ms.ToArray
            End Using
            bytes(0) = AscW("C"c) : bytes(1) = AscW("C"c) : bytes(2) = AscW("1"c) : bytes(3) = AscW(" "c)
            IO.File.WriteAllBytes(Datei, bytes)
            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    ''' <summary>The text of the catalogue file, or "" if it is missing or damaged.</summary>
    Public Function LANLAVIKFileCat_Load(ByVal Datei As String) As String
        Try
            Dim bytes() As Byte = IO.File.ReadAllBytes(Datei)
            bytes(0) = 80 : bytes(1) = 75 : bytes(2) = 3 : bytes(3) = 4
            Using ms As New IO.MemoryStream(bytes)
                Using zip As New IO.Compression.ZipArchive(ms, IO.Compression.ZipArchiveMode.Read)
                    Using sr As New IO.StreamReader(zip.GetEntry("f").Open(), Text.Encoding.UTF8)
                        Return sr.ReadToEnd
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
