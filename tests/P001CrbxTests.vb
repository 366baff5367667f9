Imports System.IO
Imports System.IO.Compression
Imports Xunit

''' <summary>001 BauSIA451: export to and import from .CRBX through the built exe.</summary>
Public Class P001CrbxTests

    ' Catalogue chapter 211 (comes back only when the SME file lists it) and reserve chapter 291,
    ' whose first subquantity has detail-quantity groups 1 and 2 (lines: formula, tab, quantity).
    Private Shared ReadOnly Pbxf As String =
        "<PBXF><Head><D DT=""B"" Id=""DOK-1""/><G><O GV=""P""><O C=""H1"" T=""Haus 1""/></O></G></Head><Body>" &
        "<K N=""211"" V=""2020""><P N=""111"" S=""Aushub""><V N=""1"">Humus</V><L M=""m2""><T><M M=""3""/></T></L></P></K>" &
        "<K N=""291"" V=""2020"" T=""Eigene Arbeiten""><P N=""101"" S=""Mauerwerk"" ECO=""1""><V N=""1"">Backstein</V><V N=""2"">15 cm</V>" &
        "<L M=""m2""><T><M M=""12.5""><D><G N=""1"" T=""12.5"">2*5" & vbTab & "10" & vbLf & "0.5*5" & vbTab & "2.5</G>" &
        "<G N=""2"" T=""3"">1*3" & vbTab & "3</G></D></M><G O=""H1""/></T><T><M M=""4""/></T></L></P></K></Body></PBXF>"

    ''' <summary>
    ''' The built program every Job call starts; the tests read its results from the error and data
    ''' files each job names, not from the process.
    ''' </summary>
    Private ReadOnly Program As String = Exe("001_BauSIA451", "BauSIA451.exe")

    ''' <summary>
    ''' The lines become a parameter file in folder, and its path is passed in quotes so a folder
    ''' containing spaces stays one argument.
    ''' </summary>
    Private Function Job(folder As String, ParamArray lines() As String) As Result
        Return Run(Program, """" & ParamFile(folder, lines) & """", display:=True)
    End Function

    ''' <summary>Exports the PBXF with detail-quantity group 1 to d.crbx; gives its path.</summary>
    Private Function ExportCrbx(folder As String) As String
        ' ExportCrbx reads this file through the DataFile line; every test that calls ExportCrbx
        ' starts from this same fixture.
        File.WriteAllText(Path.Combine(folder, "d.pbxf"), Pbxf)
        ' DetailQuantityGroups=1 keeps detail-quantity group 1 and leaves out group 2 of position
        ' 291.101; the infodq and round-trip tests depend on that.
        Job(folder, "export", "Errorfile=" & Path.Combine(folder, "export.txt"), "ExchangeFormat=.CRBX", "DetailQuantityGroups=1",
            "DataFile=" & Path.Combine(folder, "d.pbxf"), "ExchangeFile=" & Path.Combine(folder, "d.crbx"))
        ' A successful job starts its error file with "OK   ["; checking it here makes a failed
        ' export fail at this point instead of later in the test.
        Assert.StartsWith("OK   [", File.ReadAllText(Path.Combine(folder, "export.txt")))
        Return Path.Combine(folder, "d.crbx")
    End Function

    <Fact>
    Public Sub Export_CRBX_then_info_and_infodq_list_it()
        Dim d As String = NewFolder()
        Dim f As String = ExportCrbx(d)
        Using z As ZipArchive = ZipFile.OpenRead(f)
            ' The spec is the archive's first entry and is named after the exported file, so
            ' d.crbx gives d.E1S.
            Assert.Equal("d.E1S", z.Entries(0).FullName)
            Dim s As String = New StreamReader(z.Entries(0).Open()).ReadToEnd()
            ' Characters 7 to 12 of the spec text hold the format tag "CRBX17".
            Assert.Equal("CRBX17", s.Substring(7, 6))
            Assert.EndsWith(vbCrLf, s)
        End Using

        Job(d, "info", "Errorfile=" & Path.Combine(d, "info.txt"), "ExchangeFile=" & f)
        Dim info As String = File.ReadAllText(Path.Combine(d, "info.txt"))
        ' Chapter 211 is listed with version 2020 and an empty title, followed by its position
        ' written as chapter plus six-digit position, so 211 and 111 give 211000111.
        Assert.Contains(vbLf & "211" & vbTab & "2020" & vbTab & vbLf & "211000111" & vbTab & "1" & vbLf, info)
        ' Reserve positions (291.101) are not listed.
        Assert.Contains(vbLf & "291" & vbTab & "2020" & vbTab & "Eigene Arbeiten" & vbLf & "[C]", info)

        Job(d, "infodq", "Errorfile=" & Path.Combine(d, "dq.txt"), "ExchangeFile=" & f)
        ' [A] lists the kept groups (only 1). [B] gives position 291000101 with quantity 12.5 and
        ' object H1, then one line for each group-1 detail row: group, row number, formula and
        ' quantity. Group 2's row 1*3 does not appear.
        Assert.Equal("[A]" & vbLf & "1" & vbLf & "[B]" & vbLf &
                     "291000101" & vbTab & "12.5" & vbTab & "H1" & New String(CChar(vbTab), 9) & vbLf &
                     vbTab & "1" & vbTab & "1" & vbTab & "2*5" & vbTab & "10" & vbLf &
                     vbTab & "1" & vbTab & "2" & vbTab & "0.5*5" & vbTab & "2.5" & vbLf & "[.]",
                     File.ReadAllText(Path.Combine(d, "dq.txt")))
    End Sub

    <Fact>
    Public Sub Import_CRBX_round_trip_keeps_chapters_positions_variables_quantities_and_selected_detail_quantities()
        Dim d As String = NewFolder()
        Dim f As String = ExportCrbx(d)
        ' The SME file lists chapter 211, and the fixture's catalogue chapter comes back only when
        ' it is listed there.
        File.WriteAllText(Path.Combine(d, "sme.txt"), "211" & vbTab & "Aushub" & vbTab & "m2" & vbTab & vbCrLf)
        Job(d, "import", "Errorfile=" & Path.Combine(d, "import.txt"), "DataFile=" & Path.Combine(d, "back.pbxf"),
            "ExchangeFile=" & f, "SMEFile=" & Path.Combine(d, "sme.txt"))
        Assert.StartsWith("OK   [", File.ReadAllText(Path.Combine(d, "import.txt")))

        Dim x As XElement = XElement.Load(Path.Combine(d, "back.pbxf"))
        ' The document id in the head survives the export and import.
        Assert.Equal("DOK-1", x.Element("Head").Element("D").@Id)
        Dim k = x.Element("Body").Elements("K").ToList()
        ' Both chapters return in their original order.
        Assert.Equal({"211", "291"}, k.Select(Function(e) e.@N))
        Assert.Equal("3", k(0).Element("P").Element("L").Element("T").Element("M").@M)
        Dim p = k(1).Element("P")
        ' The ECO attribute and the unit m2 survive the round trip together with the position
        ' number and short text.
        Assert.Equal({"101", "Mauerwerk", "1", "m2"}, {p.@N, p.@S, p.@ECO, p.Element("L").@M})
        Assert.Equal({"Backstein", "15 cm"}, p.Elements("V").Select(Function(e) e.Value))
        ' Two subquantities: the detail rows are not taken as further ones.
        Dim t = p.Element("L").Elements("T").ToList()
        Assert.Equal({"12.5", "4"}, t.Select(Function(e) e.Element("M").@M))
        ' The object assignment G O="H1" stays on the first subquantity.
        Assert.Equal("H1", t(0).Element("G").@O)
        ' Group 1 only: group 2 lies outside DetailQuantityGroups=1.
        Dim g = t(0).Element("M").Element("D").Elements("G").ToList()
        Assert.Equal({"1"}, g.Select(Function(e) e.@N))
        ' The group total 12.5 and the tab- and line-separated rows come back unchanged.
        Assert.Equal("12.5", g(0).@T)
        Assert.Equal("2*5" & vbTab & "10" & vbLf & "0.5*5" & vbTab & "2.5", g(0).Value)
        ' The second subquantity (4) had no detail quantities and gets no D element.
        Assert.Null(t(1).Element("M").Element("D"))
        ' The head's detail-group list names only the exported group.
        Assert.Equal({"1"}, x.Element("Head").Element("DG").Elements("G").Select(Function(e) e.@N))
    End Sub

    <Fact>
    Public Sub Import_of_a_CRBX_without_spec_writes_Error_4()
        Dim d As String = NewFolder()
        Dim f As String = Path.Combine(d, "x.crbx")
        ' An archive whose only entry is an image has no spec entry to read.
        Using z As ZipArchive = ZipFile.Open(f, ZipArchiveMode.Create)
            z.CreateEntry("bild (CRBX-1).png")
        End Using
        Job(d, "import", "Errorfile=" & Path.Combine(d, "s.txt"), "DataFile=" & Path.Combine(d, "back.pbxf"), "ExchangeFile=" & f)
        Assert.StartsWith("Error 4   [", File.ReadAllText(Path.Combine(d, "s.txt")))
        ' A failed import must not write the data file.
        Assert.False(File.Exists(Path.Combine(d, "back.pbxf")))
    End Sub

    ''' <summary>Exports the document with x to a new .CRBX; gives its spec text, Nothing when the export fails.</summary>
    Private Function Spez(x As BauSIA451.clsIfA18, dok As BauSIA451.clsPBXF.DokPBXF) As String
        ' Each call uses a fresh folder, so repeated calls on one instance never read an earlier
        ' archive.
        Dim f As String = Path.Combine(NewFolder(), "d.crbx")
        If Not x.Save_Dok_to_CRBX(dok, "", "", "", "", f) Then Return Nothing
        Using z As ZipArchive = ZipFile.OpenRead(f)
            Return New StreamReader(z.Entries(0).Open()).ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub Import_CRBX_keeps_the_price_type_of_a_subquantity()
        Dim d As String = NewFolder()
        Assert.True(New BauSIA451.clsIfA18().Save_Dok_to_CRBX(P001Tests.Dok("O=""A""", ""), "", "", "", "", Path.Combine(d, "d.crbx")))
        Dim p As New BauSIA451.clsPBXF
        Assert.True(New BauSIA451.clsIfA18().Load_Dok_from_CRBX(p.Dok, "", "", "", Path.Combine(d, "d.crbx")))
        ' The subquantity built with O="A" must come back from a save and load with price type
        ' "E".
        Assert.Equal("E", p.Dok.Body.Kapitel(0).Position(0).Leistungsposition.Teilmenge(0).Preis.Preisart)
    End Sub

    <Fact>
    Public Sub Export_CRBX_of_AV_groups_without_used_variant_or_AV_classification()
        ' Group X's variant is used by no position (no primary variant); then no AV classification.
        Assert.NotNull(Spez(New BauSIA451.clsIfA18(), P001Tests.Dok("G=""X""", "<G><AV><G C=""X"" T=""Gruppe X""><V C=""1"" T=""V1""/></G></AV></G>")))
        Assert.NotNull(Spez(New BauSIA451.clsIfA18(), P001Tests.Dok("G=""X""", "")))
    End Sub

    <Fact>
    Public Sub Second_CRBX_export_by_one_instance_takes_its_own_cost_and_element_group_texts()
        ' One instance serves both exports, so texts from the first document's cost and element
        ' groups are still within reach of the second.
        Dim x As New BauSIA451.clsIfA18
        Spez(x, P001Tests.Dok("K=""1"" E=""A""", "<G><K><K C=""1"" T=""Erdarbeiten""/></K><E><E C=""A"" T=""Aushub""/></E></G>"))
        Dim s As String = Spez(x, P001Tests.Dok("K=""2"" E=""B""", "<G><K/><E/></G>"))
        ' The second document declares empty K and E groups, so the spec is expected to contain
        ' "Text [2]" and "Text [B]" built from its own codes.
        Assert.Contains("Text [2]", s)
        Assert.Contains("Text [B]", s)
    End Sub

    <Fact>
    Public Sub Import_reads_a_positions_subquantities_after_its_classifications()
        ' 291.101: a subquantity (G6) in object H1, and a classification line (G4).
        Dim f As String = Spez(New BauSIA451.clsIfA18(), P001Tests.Dok("O=""H1""", ""))
        Dim i As New BauSIA451.clsIfA18_SIA451
        ' s is passed to every ByRef text output; the test never checks those values.
        Dim s As String = Nothing, n, v As Integer, b As Boolean, m As Double
        ' A classification line for 291.101 in object H1 is inserted directly before the spec's Z
        ' line, so it follows the subquantity line that Spez already wrote.
        Assert.True(i.Import_Initialize(f.Replace(vbCrLf & "Z", vbCrLf & "G291   000101    H1" & Space(22) & "4" & vbCrLf & "Z")))
        i.SME = New BauSIA451.clsIfA18_SME()
        Assert.True(i.Import_Kapitel(n, v, s) AndAlso i.Import_Position(n, s, s) AndAlso i.Import_VBGliederung(s, s, s, s, s, s, s, s, s, b))
        ' The second call must report that no further classification line follows.
        Assert.False(i.Import_VBGliederung(s, s, s, s, s, s, s, s, s, b))
        ' After the classification has been read, Import_Teilmenge still returns the position's
        ' subquantity, here with quantity 2.5.
        Assert.True(i.Import_Teilmenge(False, m, s, 0, s, s, s, s, s, s, s, s, s, s, n, s, v))
        Assert.Equal(2.5, m)
    End Sub

End Class
