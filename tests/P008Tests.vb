Imports System.IO
Imports Xunit

''' <summary>008 BauCtxAct: the refresh of a catalogue folder's context caches, through the built .exe.</summary>
Public Class P008Tests

    ''' <summary>Row of CRBlic_csd.cl1: NPK, lang, versionYear, chapter, from, to, read, full, releaseYear, Stand, customerNr, licenceNr.</summary>
    Friend Const Row241 As String = "NPK" & vbTab & "de" & vbTab & "2020" & vbTab & "241" & vbTab & "2020-01-01" & vbTab & "2030-12-31" & vbTab & "1" & vbTab & "1" & vbTab & "2020" & vbTab & "3" & vbTab & "1001" & vbTab & "55"

    ''' <summary>A catalogue folder with the chapter list (one licence row for 2020/de/241) and the .cc2 of that chapter.</summary>
    Friend Shared Function Catalogue() As String
        ' Each call gives a new folder, so tests sharing this helper never see each other's files.
        Dim dir As String = NewFolder()
        ' The licence file is a "WS" tab "1" line followed by Row241, saved with the program's own
        ' licence class. Its customer 1001 and licence 55 must appear in the position request.
        Call New IxraRo.clsLANLAVIKFileLicence().LANLAVIKFileLic_Save(Path.Combine(dir, "CRBlic_csd.cl1"), "WS" & vbTab & "1" & vbLf & Row241)
        ' The chapter file for 2020/de/241 is created empty.
        IO.File.WriteAllText(Path.Combine(dir, "LANLAVIK20de_ws241.cc2"), "")
        Return dir
    End Function

    ''' <summary>The stand-in's data: products of chapter 241 (2020, de); 113.100 has none.</summary>
    Friend Shared Function PrdData() As String
        ' This folder is given to Services as its data. The positions it answers come from
        ' prd/<year>_<lang>_<chapter>.txt.
        Dim data As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(data, "prd"))
        ' Lines are position TAB product. In the resulting cache "112300;241002", 112.300 appears
        ' once although listed twice, 113.100 is left out because it has no product, and the dots
        ' are removed.
        IO.File.WriteAllText(Path.Combine(data, "prd", "2020_de_241.txt"),
            "112.300" & vbTab & "Produkt A" & vbLf & "112.300" & vbTab & "Produkt B" & vbLf & "113.100" & vbTab & vbLf & "241.002" & vbTab & "Produkt C" & vbLf)
        Return data
    End Function

    Private Shared Function Caches(ByVal dir As String, ByVal typ As String) As String()
        ' Directory.GetFiles throws when ctx is missing, so callers use this only where ctx was
        ' created.
        Return Directory.GetFiles(Path.Combine(dir, "ctx"), "ctx_" & typ & "_*.cache")
    End Function

    ''' <summary>
    ''' Empty arguments give 1 and a missing Dir gives 2. A V with two parts or a zero part gives
    ''' 11, and with no NPK 3. An NPK without a fourth part gives 4, year 1988 gives 5, language en
    ''' 6, chapter 99 7, and fourth part 100 gives 8. A non-numeric V or year gives 9. NPK=all on a
    ''' folder without a readable licence file gives 21.
    ''' </summary>
    <Theory>
    <InlineData("", 1)>
    <InlineData("Dir={missing}", 2)>
    <InlineData("Dir={dir}", 11)>
    <InlineData("Dir={dir} V=1;2", 11)>
    <InlineData("Dir={dir} V=1;1;0", 11)>
    <InlineData("Dir={dir} V=1;1;1", 3)>
    <InlineData("Dir={dir} V=1;1;1 NPK=2020;de;241", 4)>
    <InlineData("Dir={dir} V=1;1;1 NPK=1988;de;241;0", 5)>
    <InlineData("Dir={dir} V=1;1;1 NPK=2020;en;241;0", 6)>
    <InlineData("Dir={dir} V=1;1;1 NPK=2020;de;99;0", 7)>
    <InlineData("Dir={dir} V=1;1;1 NPK=2020;de;241;100", 8)>
    <InlineData("Dir={dir} V=x;1;1 NPK=all", 9)>
    <InlineData("Dir={dir} V=1;1;1 NPK=20x0;de;241;0", 9)>
    <InlineData("Dir={dir} V=1;1;1 NPK=all", 21)>
    <InlineData("Dir={dir} V=1;1;1 NPK=all list", 21)>
    Public Sub Arguments_ExitCodes(ByVal args As String, ByVal expected As Integer)
        ' The folder is new and empty, so every case starts without a licence file or ctx.
        Dim dir As String = NewFolder()
        ' " list" is a marker for this test only. It puts an unreadable CRBlic_csd.cl1 into the
        ' folder and is stripped (5 characters) before the program sees the arguments.
        If args.EndsWith(" list") Then
            IO.File.WriteAllText(Path.Combine(dir, "CRBlic_csd.cl1"), "kein Container")
            args = args.Substring(0, args.Length - 5)
        End If
        ' {missing} becomes a subfolder x that is never created. The program runs from its built
        ' folder, with no server address set.
        Dim r = Run(Exe("008_BauCtxAct", "BauCtxAct.exe"), args.Replace("{dir}", dir).Replace("{missing}", Path.Combine(dir, "x")))
        Assert.Equal(expected, r.ExitCode)
        ' ctx exists exactly when the code is above 2. Codes 1 and 2 end before creating it, while
        ' "V=1;2" giving 11 still leaves ctx behind.
        Assert.Equal(expected > 2, Directory.Exists(Path.Combine(dir, "ctx")))
    End Sub

    <Theory>
    <InlineData("2020;de;241;3")>
    <InlineData("all")>
    Public Sub Prd_WritesCacheWithStandInPositions(ByVal npk As String)
        Dim dir As String = Catalogue()
        Using s As New Services(PrdData())
            ' V=7;7;7 with either the single chapter or "all" must lead to the same single PRDpos
            ' cache.
            Dim r = Run(CopyProgram("008_BauCtxAct", "BauCtxAct.exe", s.Url), "Dir=" & dir & " V=7;7;7 NPK=" & npk)
            Assert.Equal(0, r.ExitCode)
            Assert.Contains("<licence xmlns="""">55</licence><customer xmlns="""">1001</customer><chapter xmlns="""">241</chapter>", s.Log)
        End Using
        Dim c = Caches(dir, "PRDpos")
        Assert.Single(c)
        ' The cache name carries year, language, chapter, then 0 even though NPK's fourth part was
        ' 3, then the write time as yyyy-MM-dd_HH-mm-ss.
        Assert.Matches("ctx_PRDpos_2020_de_241_0_\d{4}-\d\d-\d\d_\d\d-\d\d-\d\d\.cache$", c(0))
        Assert.Equal("112300;241002", IO.File.ReadAllText(c(0)))
    End Sub

    ''' <summary>A cache ageDays old: still valid (V=7) it stays untouched and nothing is asked; expired it is
    ''' renamed when the data did not change, else replaced.</summary>
    <Theory>
    <InlineData(1, "1", True, "1")>
    <InlineData(10, "112300;241002", False, "112300;241002")>
    <InlineData(10, "1", False, "112300;241002")>
    Public Sub Prd_ExistingCache(ByVal ageDays As Integer, ByVal oldData As String, ByVal keepsOld As Boolean, ByVal expected As String)
        Dim dir As String = Catalogue()
        Directory.CreateDirectory(Path.Combine(dir, "ctx"))
        ' Only the timestamp in the name is set back ageDays days; the file's own write time is
        ' now. The expiry in these cases therefore follows the name.
        Dim old As String = Path.Combine(dir, "ctx", "ctx_PRDpos_2020_de_241_0_" & Now.AddDays(-ageDays).ToString("yyyy-MM-dd_HH-mm-ss") & ".cache")
        ' Case 1: one day old with V=7, kept as is. Case 2: ten days old with equal data, so only
        ' the name changes. Case 3: ten days old with different data, so the file is replaced by
        ' "112300;241002".
        IO.File.WriteAllText(old, oldData)
        Using s As New Services(PrdData())
            Assert.Equal(0, Run(CopyProgram("008_BauCtxAct", "BauCtxAct.exe", s.Url), "Dir=" & dir & " V=7;7;7 NPK=2020;de;241;3").ExitCode)
            ' The server is asked for positions exactly when the cache had expired.
            Assert.Equal(Not keepsOld, s.Log.Contains("getPRDRelatedNPKPositionsForChapter"))
        End Using
        Dim c = Caches(dir, "PRDpos")
        Assert.Single(c)
        Assert.Equal(keepsOld, c(0) = old)
        Assert.Equal(expected, IO.File.ReadAllText(c(0)))
    End Sub

    ''' <summary>With an unsigned LUI for the row's customer and licence, ECO and REV stop at the missing
    ''' signature file: the sign-in carries the LUI (line ends escaped) and no signature, nothing stands in
    ''' for it, and no ECO/REV cache is written.</summary>
    <Fact>
    Public Sub EcoRev_EndAtMissingSignature()
        Dim dir As String = Catalogue()
        ' An unsigned LUI is saved for workstation 3, licence 55 and customer 1001, with a CRLF
        ' inside its text. No signature file sits beside it.
        Call New IxraRo.clsLANLAVIKFileLicence().LANLAVIKFileLic_Save(Path.Combine(dir, "CRBwslic_3_lui55.cl1"), "<licenceunlockinfo>" & vbCrLf & "<licence nr=""55"" /><customer nr=""1001"" /><workstation>3</workstation></licenceunlockinfo>")
        Using s As New Services(PrdData())
            Assert.Equal(0, Run(CopyProgram("008_BauCtxAct", "BauCtxAct.exe", s.Url), "Dir=" & dir & " V=7;7;7 NPK=2020;de;241;3").ExitCode)
            ' In the sign-in body the CRLF appears as \r\n and the quotes around 55 are escaped.
            Assert.Contains("/authWithLUI  {""lui"":""<licenceunlockinfo>\r\n<licence nr=\""55\""", s.Log)
            Assert.Contains("""signature"":""""}", s.Log)
        End Using
        Assert.Empty(Caches(dir, "ECOpos"))
        Assert.Empty(Caches(dir, "REVpos"))
        ' The PRDpos cache is still written, so the failed sign-in stops only ECO and REV.
        Assert.Single(Caches(dir, "PRDpos"))
    End Sub

End Class

''' <summary>008's clsJSONParse on the shapes modMain reads.</summary>
Public Class P008JsonTests

    <Fact>
    Public Sub Object_WithNestedPayload()
        Dim j As New BauCtxAct.clsJSONParse()
        Dim keys() As String = Nothing, vals() As String = Nothing
        ' Initialize gives the text to parse, or Nothing for null, blank or cut-off input (see
        ' NoObject).
        Dim text = j.Initialize("{""retcode"":0,""payload"":{""sessiontoken"":""a\""b"",""n"":null}}")
        ' 1 means an object was read. keys and vals hold only top-level items, and payload stays
        ' as raw object text.
        Assert.Equal(1, j.ParseObject(text, keys, vals))
        Assert.Equal("0", j.ValueFromItem("retcode", keys, vals))
        Assert.Null(j.ValueFromItem("error", keys, vals))
        ' Parsing the payload text reuses the same arrays, replacing the outer items.
        Assert.Equal(1, j.ParseObject(j.ValueFromItem("payload", keys, vals), keys, vals))
        ' The escaped quote in the value comes back unescaped.
        Assert.Equal("a""b", j.ValueFromItem("sessiontoken", keys, vals))
        ' A JSON null reads as Nothing, the same as an absent key or Nothing arrays.
        Assert.Null(j.ValueFromItem("n", keys, vals))
        Assert.Null(j.ValueFromItem("n", Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub PositionsArray()
        Dim j As New BauCtxAct.clsJSONParse()
        Dim keys() As String = Nothing, vals() As String = Nothing, items() As String = Nothing
        ' Numbers come back as their text, e.g. 112 and 1.5, and the nested array stays raw text.
        j.ParseObject("{""positions"":[{""npkHPosition"":112,""npkUPosition"":300,""npkVariable"":2,""mark"":""x""},{""npkHPosition"":1.5}]}", keys, vals)
        Dim list = j.ValueFromItem("positions", keys, vals)
        Assert.True(j.JsonStringIsArray(list))
        ' ParseArray fills items with each element's raw text and gives their count.
        Assert.Equal(2, j.ParseArray(list, items))
        Assert.Equal(1, j.ParseObject(items(0), keys, vals))
        Assert.Equal({"112", "300", "2", "x"}, {"npkHPosition", "npkUPosition", "npkVariable", "mark"}.Select(Function(k) j.ValueFromItem(k, keys, vals)))
        j.ParseObject(items(1), keys, vals)
        Assert.Equal("1.5", j.ValueFromItem("npkHPosition", keys, vals))
    End Sub

    <Theory>
    <InlineData(Nothing)>
    <InlineData("  ")>
    <InlineData("{""retcode"":")>
    <InlineData("[1,2]")>
    Public Sub NoObject(ByVal json As String)
        Dim j As New BauCtxAct.clsJSONParse()
        ' keys and vals start with one entry, so the asserts show ParseObject empties them on
        ' failure.
        Dim keys() As String = {"k"}, vals() As String = {"v"}, items() As String = Nothing
        ' Initialize is not checked for "[1,2]".
        If json <> "[1,2]" Then Assert.Null(j.Initialize(json))
        Assert.Equal(0, j.ParseObject(json, keys, vals))
        Assert.Empty(keys)
        Assert.Empty(vals)
        ' "[1,2]" is no object, so ParseObject gives 0, but ParseArray reads both elements.
        Assert.Equal(json = "[1,2]", j.JsonStringIsArray(json))
        Assert.Equal(If(json = "[1,2]", 2, 0), j.ParseArray(json, items))
    End Sub

End Class
