''' <summary>
''' Licence files (.cl1): a zip archive with the one entry "file.file" (UTF-8 text). Every byte from
''' offset 4 on is stored raised by 123 modulo 256, and the first four bytes hold "CL1 " instead of
''' the zip signature; readers put "PK" 3 4 back (as 008's p_Lizenzdatei_cl1_lesen does).
''' </summary>
Public Class clsLANLAVIKFileLicence

    ''' <summary>The text of the licence file, or Nothing if it is missing or damaged.</summary>
    Public Function LANLAVIKFileLic_Load(ByVal Datei As String) As String
        Try
            Dim bytes() As Byte = IO.File.ReadAllBytes(Datei)
            bytes(0) = 80 : bytes(1) = 75 : bytes(2) = 3 : bytes(3) = 4
            For i As Integer = 4 To bytes.Length - 1
                bytes(i) = CByte((bytes(i) + 256 - 123) Mod 256)
            Next
            Using ms As New IO.MemoryStream(bytes)
                Using zip As New IO.Compression.ZipArchive(ms, IO.Compression.ZipArchiveMode.Read)
                    Using sr As New IO.StreamReader(zip.GetEntry("file.file").Open(), Text.Encoding.UTF8)
                        Return sr.ReadToEnd
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Writes (or overwrites) the licence file; 0 = OK, 1 = error.</summary>
    Public Function LANLAVIKFileLic_Save(ByVal Datei As String, ByVal Inhalt As String) As Integer
        Try
            Dim bytes() As Byte
            Using ms As New IO.MemoryStream()
                Using zip As New IO.Compression.ZipArchive(ms, IO.Compression.ZipArchiveMode.Create, True)
                    Using bw As New IO.BinaryWriter(zip.CreateEntry("file.file").Open())
                        bw.Write(Text.Encoding.UTF8.GetBytes(Inhalt))
                    End Using
                End Using
                bytes = ms.ToArray
            End Using
            For i As Integer = 4 To bytes.Length - 1
                bytes(i) = CByte((bytes(i) + 123) Mod 256)
            Next
            bytes(0) = AscW("C"c) : bytes(1) = AscW("L"c) : bytes(2) = AscW("1"c) : bytes(3) = AscW(" "c)
            IO.File.WriteAllBytes(Datei, bytes)
            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

End Class
