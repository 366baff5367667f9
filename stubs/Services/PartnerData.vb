' Working replacement of the data operations of the data service PartnerService17 (005, 007): NOT the
' real service. It answers from the data folder that Services.exe is given (second argument):
'   <data>/<de|fr|it|en>/<year>/Gliederung.xml           downloadNPKGliederung (root NPKGliederungStructure)
'   <data>/<de|fr|it|en>/<year>/NPK/<chapter>.xml        downloadNPK (root NPKChapter)
'   <data>/<de|fr|it|en>/<year>/BKP.xml, SKP, MKP, EKG   downloadBKP/SKP/MKP (BKPStructure), downloadEKG
'   <data>/<de|fr|it|en>/<year>/eBKP<51|52|53>.xml       downloadEBKP (eBKP_Structure)
'   <data>/<de|fr|it|en>/<year>/Units.xml                getUnitsOfMeasure (UnitOfMeasure elements)
'   <data>/<de|fr|it|en>/<year>/files/<name>             downloadFile, downloadAllFiles
'   <data>/drawings/<number>.tif|.eps                    downloadDrawing
' The .xml files hold the members as the proxy reads them (element per member, derived chapter nodes
' as <NPKNode xsi:type="NPKSection">); elements without a namespace are put into the service's one.
' The version lists are the year folders that hold the file (EA.xml for getEAVersions); the NPK
' versions are read from the chapter files. The login is not here: it always refuses.
Imports System.IO

Module PartnerData

    Private ReadOnly Ns As XNamespace = "http://www.crbnet.ch/partner17"

    ''' <summary>The reply to a data operation; Nothing for any other operation.</summary>
    Public Function Answer(ByVal action As String, ByVal body As String) As String
        Dim op As String = action.Substring(action.LastIndexOf("/"c) + 1)
        Dim lang As String = LanguageFolder(SoapValue(body, "language"))
        Dim year As String = SoapValue(body, "year")
        Dim product As String = SoapValue(body, "product")
        Dim result As XElement
        Select Case op
            Case "getNPKVersionYears"
                result = Ints(Directory.GetDirectories(DataFolder).SelectMany(Function(l) Years(Path.GetFileName(l), "NPK")).Distinct())
            Case "getNPKVersions"
                Dim chapter As String = SoapValue(body, "chapter") & ".xml"
                result = New XElement("r", Years(lang, Path.Combine("NPK", chapter)).Select(
                    Function(y) Version(Load(lang, y.ToString(), "NPK", chapter), SoapValue(body, "language"))))
            Case "getBKPVersions", "getSKPVersions", "getMKPVersions", "getEKGVersions", "getEAVersions"
                result = Ints(Years(lang, op.Substring(3, op.Length - 11) & ".xml"))
            Case "getEBKPVersions"
                result = Ints(Years(lang, "eBKP" & product & ".xml"))
            Case "downloadNPKGliederung" : result = Load(lang, year, "Gliederung.xml")
            Case "downloadNPK" : result = Load(lang, year, "NPK", SoapValue(body, "chapter") & ".xml")
            Case "downloadBKP", "downloadSKP", "downloadMKP", "downloadEKG" : result = Load(lang, year, op.Substring(8) & ".xml")
            Case "downloadEBKP" : result = Load(lang, year, "eBKP" & product & ".xml")
            Case "getUnitsOfMeasure" : result = Load(lang, year, "Units.xml")
            Case "downloadFile"
                Dim f As String = Path.Combine(DataFolder, lang, year, "files", Path.GetFileName(SoapValue(body, "name")))
                result = If(File.Exists(f), New XElement("r", Convert.ToBase64String(File.ReadAllBytes(f))), Nothing)
            Case "downloadAllFiles"
                Dim d As String = Path.Combine(DataFolder, lang, year, "files")
                result = New XElement("r", If(Directory.Exists(d), Directory.GetFiles(d), {}).Select(
                    Function(f) New XElement(Ns + "LANLAVIKFile", New XElement(Ns + "name", Path.GetFileName(f)),
                                             New XElement(Ns + "contents", Convert.ToBase64String(File.ReadAllBytes(f))))))
            Case "downloadDrawing"
                Dim d As String = Path.Combine(DataFolder, "drawings")
                Dim ids = XDocument.Parse(body).Descendants().Where(Function(e) e.Name.LocalName = "string").Select(Function(e) e.Value)
                result = New XElement("r", ids.SelectMany(Function(id) If(Directory.Exists(d), Directory.GetFiles(d, Path.GetFileName(id) & ".*"), {}).Take(1)).Select(
                    Function(f) New XElement(Ns + "Drawing", New XElement(Ns + "number", Path.GetFileNameWithoutExtension(f)),
                                             New XElement(Ns + "mimeType", If(f.EndsWith(".eps"), "application/postscript", "image/tiff")),
                                             New XElement(Ns + "imgData", Convert.ToBase64String(File.ReadAllBytes(f))))))
            Case Else
                Return Nothing
        End Select
        Dim response As New XElement(Ns + (op & "Response"))
        If result IsNot Nothing Then
            result.Name = Ns + (op & "Result")
            response.Add(result)
        End If
        Return SoapEnvelope(response.ToString(SaveOptions.DisableFormatting))
    End Function

    ''' <summary>The data folder's name of a TLanguage value ("" for none).</summary>
    Private Function LanguageFolder(ByVal language As String) As String
        Select Case language
            Case "Deutsch" : Return "de"
            Case "Francais" : Return "fr"
            Case "Italiano" : Return "it"
            Case "English" : Return "en"
        End Select
        Return ""
    End Function

    ''' <summary>The years of a language folder that hold the given file or folder, ascending.</summary>
    Private Function Years(ByVal lang As String, ByVal name As String) As IEnumerable(Of Integer)
        Dim d As String = Path.Combine(DataFolder, lang)
        If lang = "" OrElse Not Directory.Exists(d) Then Return {}
        Dim y As Integer
        Return Directory.GetDirectories(d).Where(Function(f) Integer.TryParse(Path.GetFileName(f), y) AndAlso
            (File.Exists(Path.Combine(f, name)) OrElse Directory.Exists(Path.Combine(f, name)))).
            Select(Function(f) CInt(Path.GetFileName(f))).OrderBy(Function(v) v).ToList()
    End Function

    Private Function Ints(ByVal values As IEnumerable(Of Integer)) As XElement
        Return New XElement("r", values.OrderBy(Function(v) v).Select(Function(v) New XElement(Ns + "int", v)))
    End Function

    ''' <summary>A data file with its elements in the service's namespace; Nothing if it is missing.</summary>
    Private Function Load(ByVal ParamArray parts() As String) As XElement
        Dim f As String = Path.Combine(DataFolder, Path.Combine(parts))
        If parts(0) = "" OrElse Not File.Exists(f) Then Return Nothing
        Dim x As XElement = XElement.Load(f)
        For Each e As XElement In x.DescendantsAndSelf()
            If e.Name.Namespace = XNamespace.None Then e.Name = Ns + e.Name.LocalName
        Next
        Return x
    End Function

    ''' <summary>An NPKVersion from a chapter's version, releaseYear and stand.</summary>
    Private Function Version(ByVal chapter As XElement, ByVal language As String) As XElement
        Return New XElement(Ns + "NPKVersion", New XElement(Ns + "version", chapter.Element(Ns + "version").Value),
                            New XElement(Ns + "releaseYear", chapter.Element(Ns + "releaseYear").Value),
                            New XElement(Ns + "stand", chapter.Element(Ns + "stand").Value), New XElement(Ns + "language", language))
    End Function

End Module
