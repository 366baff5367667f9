' Stand-in for the PRD web service of 008 (SOAP 1.1, namespace http://service/): NOT the real
' service. Serves getPRDRelatedNPKPositionsForChapter from the data folder: the file
' <data>/prd/<version>_<language>_<chapter>.txt holds one product per line,
' "<mainPos>.<subPos><TAB><product>"; the answer is each position that has a product, once, in
' file order. No file: no positions.
Imports System.IO

Module Prd

    ''' <summary>The SOAP reply to a request on the PRD path, or Nothing for an operation not served.</summary>
    Public Function Answer(ByVal body As String) As String
        Dim operation As String = XDocument.Parse(body).Descendants().First(Function(x) x.Name.LocalName = "Body").Elements().First().Name.LocalName
        If operation <> "getPRDRelatedNPKPositionsForChapter" Then Return Nothing
        Dim file As String = Path.Combine(DataFolder, "prd", String.Format("{0}_{1}_{2}.txt",
            SoapValue(body, "version"), SoapValue(body, "language"), SoapValue(body, "chapter")))
        Dim positions As New List(Of String)
        If IO.File.Exists(file) Then
            For Each line As String In IO.File.ReadAllLines(file)
                Dim parts() As String = line.Split(ControlChars.Tab)
                If parts.Length > 1 AndAlso parts(1).Trim() <> "" AndAlso Not positions.Contains(parts(0).Trim()) Then positions.Add(parts(0).Trim())
            Next
        End If
        Dim result As New Text.StringBuilder()
        For Each p As String In positions
            Dim hu() As String = p.Split("."c)
            result.Append("<return><mainPos>" & hu(0) & "</mainPos><subPos>" & hu(1) & "</subPos></return>")
        Next
        Return SoapEnvelope("<ns2:getPRDRelatedNPKPositionsForChapterResponse xmlns:ns2=""http://service/"">" & result.ToString() &
                            "</ns2:getPRDRelatedNPKPositionsForChapterResponse>")
    End Function

End Module
