Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>001 BauSIA451: the console jobs through the built exe, the export rules through the window.</summary>
Public Class P001Tests

    ' Chapter 211 (catalogue, comes back on import only when the SME file lists it) and the
    ' reserve chapter 291 (keeps its title); subquantities with their own prices and price types
    ' in 211.112; 211.111's first variable in alternative group 2.
    Private Const Pbxf As String =
        "<PBXF><Head><D DT=""C""/></Head><Body>" &
        "<K N=""211"" V=""2020""><P N=""111"" S=""Aushub""><V N=""1"" G=""2"">Humus für</V><V N=""2"">30 cm</V>" &
        "<L M=""m2""><T><M M=""1.5""/><P P=""12.5""/></T></L></P>" &
        "<P N=""112"" S=""Planie""><L M=""m3"" P=""1""><T><M M=""2""/><P P=""3.25"" A=""E""/><G O=""A""/></T><T><M M=""4.125""/><P P=""7"" A=""F""/><G O=""B""/></T></L></P></K>" &
        "<K N=""291"" V=""2020"" T=""Eigene Arbeiten""><P N=""101"" S=""Regie""><V N=""1"">Stunden</V><L M=""h""><T><M M=""10""/><P P=""95""/></T></L></P></K>" &
        "</Body></PBXF>"

    ''' <summary>
    ''' Path of the built export program that every console job below runs.
    ''' </summary>
    Private ReadOnly Program As String = Exe("001_BauSIA451", "BauSIA451.exe")
    ''' <summary>
    ''' The .01S files are read back in code page 850, so that a character such as ü comes back as
    ''' it was written.
    ''' </summary>
    Private ReadOnly Cp850 As Encoding = Encoding.GetEncoding(850)

    ''' <summary>
    ''' The parameter lines go into a file made in the folder, and its path, in quotes, is the
    ''' program's only argument. The quotes keep a path with spaces as one argument. The Result is
    ''' returned so that a caller can check ExitCode.
    ''' </summary>
    Private Function Job(folder As String, ParamArray lines() As String) As Result
        Return Run(Program, """" & ParamFile(folder, lines) & """", display:=True)
    End Function

    ''' <summary>Writes the PBXF and exports it to d.01s; gives the .01S path.</summary>
    Private Function Export01S(folder As String) As String
        ' Always writes the fixed Pbxf document over d.pbxf, so calling this also resets the
        ' folder's data file. Every test built on it stops here if the export does not report OK.
        File.WriteAllText(Path.Combine(folder, "d.pbxf"), Pbxf)
        Job(folder, "export", "Errorfile=" & Path.Combine(folder, "export.txt"), "ExchangeFormat=.01S",
            "DataFile=" & Path.Combine(folder, "d.pbxf"), "ExchangeFile=" & Path.Combine(folder, "d.01s"))
        Assert.StartsWith("OK   [", File.ReadAllText(Path.Combine(folder, "export.txt")))
        Return Path.Combine(folder, "d.01s")
    End Function

    <Fact>
    Public Sub Export_writes_01S_in_code_page_850()
        Dim d As String = NewFolder()
        Dim f As String = Export01S(d)
        ' Splitting on CRLF with StringSplitOptions.None keeps an empty last element when the file
        ' ends in CRLF. The next assert relies on that, and lines(Length - 2) is then the last
        ' record.
        Dim lines() As String = File.ReadAllText(f, Cp850).Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal("", lines.Last())
        ' Substring starts at a zero-based index: here characters 7 to 12 of the first record.
        Assert.Equal("451-92", lines(0).Substring(7, 6))
        ' The document type sits at index 43 of the first record; here it is the C from DT="C".
        Assert.Equal("C", lines(0).Substring(43, 1))
        Assert.Equal("Z", lines(lines.Length - 2).Substring(0, 1))
        ' The record that carries 211.111's first variable has kind 3 at index 41 and its text
        ' from index 92 on.
        Assert.Contains(lines, Function(z) z.StartsWith("G211   0001110101") AndAlso z.Substring(41, 1) = "3" AndAlso z.Substring(92).StartsWith("Humus für"))
        ' The kind 5 record of 211.111 holds, from index 58, the unit m2, a space and a signed
        ' field of twelve digits. 1250 is the price 12.5 with two implied decimals, so a price of
        ' 3.25 would show as +000000000325.
        Assert.Contains(lines, Function(z) z.StartsWith("G211   000111") AndAlso z.Substring(41, 1) = "5" AndAlso z.Substring(58, 16) = "m2 +000000001250")
        Assert.Contains(CByte(&H81), File.ReadAllBytes(f))   ' ü in code page 850
    End Sub

    <Fact>
    Public Sub Import_01S_round_trip_keeps_chapters_positions_variables_quantities_prices()
        Dim d As String = NewFolder()
        Dim f As String = Export01S(d)
        ' One SME line with four tab-separated fields (chapter, text, unit, empty). Chapter 211
        ' comes back on import only because it is listed here.
        File.WriteAllText(Path.Combine(d, "sme.txt"), "211" & vbTab & "Aushub" & vbTab & "m2" & vbTab & vbCrLf)
        Job(d, "import", "Errorfile=" & Path.Combine(d, "import.txt"), "DataFile=" & Path.Combine(d, "back.pbxf"),
            "ExchangeFile=" & f, "SMEFile=" & Path.Combine(d, "sme.txt"))
        Assert.StartsWith("OK   [", File.ReadAllText(Path.Combine(d, "import.txt")))

        Dim x As XElement = XElement.Load(Path.Combine(d, "back.pbxf"))
        Dim k = x.Element("Body").Elements("K").ToList()
        ' Both chapters come back, in their export order.
        Assert.Equal({"211", "291"}, k.Select(Function(e) e.@N))
        Assert.Equal("Eigene Arbeiten", k(1).@T)
        Dim p111 = k(0).Elements("P").First(Function(e) e.@N = "111")
        Assert.Equal({"Humus für", "30 cm"}, p111.Elements("V").Select(Function(e) e.Value))
        ' @G gives Nothing when the attribute is missing, so only the first variable may carry the
        ' group.
        Assert.Equal({"2", Nothing}, p111.Elements("V").Select(Function(e) e.@G))
        Assert.Equal("1.5", p111.Element("L").Element("T").Element("M").@M)
        Assert.Equal("12.5", p111.Element("L").Element("T").Element("P").@P)
        Dim t112 = k(0).Elements("P").First(Function(e) e.@N = "112").Element("L").Elements("T").ToList()
        ' Each subquantity keeps its own quantity, price, price type and group. 4.125 keeps all
        ' three decimals through the fixed-width format.
        Assert.Equal({"2", "4.125"}, t112.Select(Function(e) e.Element("M").@M))
        Assert.Equal({"3.25", "7"}, t112.Select(Function(e) e.Element("P").@P))
        Assert.Equal({"E", "F"}, t112.Select(Function(e) e.Element("P").@A))
        Assert.Equal({"A", "B"}, t112.Select(Function(e) e.Element("G").@O))
        Dim p101 = k(1).Element("P")
        Assert.Equal("Stunden", p101.Element("V").Value)
        Assert.Equal("h", p101.Element("L").@M)
        Assert.Equal("95", p101.Element("L").Element("T").Element("P").@P)
    End Sub

    <Fact>
    Public Sub Info_lists_chapters_positions_and_variables_of_a_01S()
        Dim d As String = NewFolder()
        Dim f As String = Export01S(d)
        ' The info job needs no DataFile; its report is written into the Errorfile itself.
        Job(d, "info", "Errorfile=" & Path.Combine(d, "info.txt"), "ExchangeFile=" & f)
        Dim info As String = File.ReadAllText(Path.Combine(d, "info.txt"))
        Assert.Contains("DokTyp" & vbTab & "C" & vbLf, info)
        ' Lines in the report end in LF only. A chapter line is number, version and title, and the
        ' title is empty for 211. A position line is the chapter and the zero-padded position,
        ' nine digits. 211.111 adds the number and the group of its variable that has a group (1
        ' and 2), and 112, which has no variables, adds nothing.
        Assert.Contains("[B]" & vbLf & "211" & vbTab & "2020" & vbTab & vbLf & "211000111" & vbTab & "1" & vbTab & "2" & vbLf &
                        "211000112" & vbLf & "291" & vbTab & "2020" & vbTab & "Eigene Arbeiten" & vbLf & "[C]", info)
        ' TrimEnd allows trailing line breaks after the closing [.].
        Assert.EndsWith("[.]", info.TrimEnd())
    End Sub

    <Fact>
    Public Sub Failed_parameter_checks_write_no_status_file()
        Dim d As String = NewFolder()
        Dim data As String = Path.Combine(d, "d.pbxf")
        File.WriteAllText(data, Pbxf)
        Dim status As String = Path.Combine(d, "status.txt")

        ' Errorfile exists already: it stays as it is.
        File.WriteAllText(status, "earlier")
        ' An Errorfile that already exists stops the job before any work is done, yet the exit
        ' code is still 0.
        Assert.Equal(0, Job(d, "export", "Errorfile=" & status, "ExchangeFormat=.01S", "DataFile=" & data, "ExchangeFile=" & Path.Combine(d, "a.01s")).ExitCode)
        Assert.Equal("earlier", File.ReadAllText(status))
        File.Delete(status)

        ' ExchangeFile's extension differs from ExchangeFormat.
        Job(d, "export", "Errorfile=" & status, "ExchangeFormat=.01S", "DataFile=" & data, "ExchangeFile=" & Path.Combine(d, "a.crbx"))
        ' DataFile missing.
        Job(d, "export", "Errorfile=" & status, "ExchangeFormat=.01S", "DataFile=" & Path.Combine(d, "none.pbxf"), "ExchangeFile=" & Path.Combine(d, "a.01s"))
        ' Neither failed check writes a status file.
        Assert.False(File.Exists(status))
        ' None of the three runs left an exchange file.
        Assert.Empty(Directory.GetFiles(d, "a.*"))
    End Sub

    <Fact>
    Public Sub A_failed_conversion_writes_Error_N()
        Dim d As String = NewFolder()
        ' No SIA 451 file: Error 4 (ErrStatus.Import).
        File.WriteAllText(Path.Combine(d, "bad.01s"), "no SIA 451" & vbCrLf)
        ' The status line is "Error", the number, three spaces and then "[".
        Job(d, "import", "Errorfile=" & Path.Combine(d, "s1.txt"), "DataFile=" & Path.Combine(d, "out.pbxf"), "ExchangeFile=" & Path.Combine(d, "bad.01s"))
        Assert.StartsWith("Error 4   [", File.ReadAllText(Path.Combine(d, "s1.txt")))
        ' A failed import leaves no DataFile behind.
        Assert.False(File.Exists(Path.Combine(d, "out.pbxf")))
        ' An SME line with fewer than four fields: Error 4 as well.
        File.WriteAllText(Path.Combine(d, "sme.txt"), "211" & vbTab & "Aushub" & vbCrLf)
        ' Export01S runs first, as an argument, and writes a valid d.01s, so only the SME line can
        ' cause this error. It also overwrites d.pbxf and export.txt in this folder.
        Job(d, "import", "Errorfile=" & Path.Combine(d, "s3.txt"), "DataFile=" & Path.Combine(d, "out.pbxf"), "ExchangeFile=" & Export01S(d), "SMEFile=" & Path.Combine(d, "sme.txt"))
        Assert.StartsWith("Error 4   [", File.ReadAllText(Path.Combine(d, "s3.txt")))
        Assert.False(File.Exists(Path.Combine(d, "out.pbxf")))
        ' No PBXF document: Error 2 (ErrStatus.PBXFLesen).
        File.WriteAllText(Path.Combine(d, "bad.pbxf"), "<nopbxf/>")
        ' Well-formed XML whose root is not PBXF gives a reading error, not an import error.
        Job(d, "export", "Errorfile=" & Path.Combine(d, "s2.txt"), "ExchangeFormat=.01S", "DataFile=" & Path.Combine(d, "bad.pbxf"), "ExchangeFile=" & Path.Combine(d, "out.01s"))
        Assert.StartsWith("Error 2   [", File.ReadAllText(Path.Combine(d, "s2.txt")))
    End Sub

    ''' <summary>Exports d.pbxf to d.01s through the window (fMain) with the document type radio
    ''' button given; gives the window's log text.</summary>
    Private Function WindowExport(folder As String, dokTyp As String, adressnummer As String) As String
        ' Using disposes the window after its log text has been read.
        Using f As New BauSIA451.fMain
            f.Show()
            ' Finds a control by name anywhere in the window and takes the first match. A name
            ' that does not exist throws.
            Dim c = Function(name As String) f.Controls.Find(name, True)(0)
            ' The data and exchange file names below are given relative to this folder.
            c("tbxPfad").Text = folder
            c("tbxPBXFDatei").Text = "d.pbxf"
            c("tbxAustauschdatei").Text = "d.01s"
            c("tbxAdressnummer").Text = adressnummer
            ' dokTyp names the radio button to check, such as rbtnDokTypA or rbtnDokTyp0.
            CType(c(dokTyp), RadioButton).Checked = True
            CType(c("btnAusführen"), Button).PerformClick()
            ' PerformClick runs the export synchronously, so the log is complete at this point.
            Return c("tbxFehlerprotokoll").Text
        End Using
    End Function

    <Fact>
    Public Sub Window_export_applies_document_type_and_address_number()
        Dim d As String = NewFolder()
        ' A document of type B exports no prices; as A for contractor 5 it exports them.
        File.WriteAllText(Path.Combine(d, "d.pbxf"), Pbxf.Replace("DT=""C""", "DT=""B"""))
        Assert.Equal("OK.", WindowExport(d, "rbtnDokTypA", "5"))
        Dim lines() As String = File.ReadAllLines(Path.Combine(d, "d.01s"), Cp850)
        ' The checked button sets the exported type, which here is A rather than the document's
        ' own B.
        Assert.Equal("A", lines(0).Substring(43, 1))
        ' The same price field as in the type C console export shows that prices are now exported.
        Assert.Contains(lines, Function(z) z.StartsWith("G211   000111") AndAlso z.Substring(41, 1) = "5" AndAlso z.Substring(58, 16) = "m2 +000000001250")
    End Sub

    <Fact>
    Public Sub Export_with_contractor_conditions_refers_to_the_contractors_condition()
        Dim d As String = NewFolder()
        ' Type C for contractor 5, whose condition 9 refers to its condition 7; the document has
        ' no conditions of its own.
        File.WriteAllText(Path.Combine(d, "d.pbxf"),
            "<PBXF><Head><D DT=""C"" PUA=""5""/></Head><Body><U><U><A Nr=""5""/><C T=""100"">" &
            "<K ID=""7"" KA=""1"" W=""2"">Rabatt</K><K ID=""9"" BID=""7"" KA=""1"" W=""3"">Rabatt 2</K></C></U></U></Body></PBXF>")
        ' The window is given rbtnDokTyp0 and no address number. The document's head names type C
        ' and contractor 5 (PUA).
        Assert.Equal("OK.", WindowExport(d, "rbtnDokTyp0", ""))
        ' Exactly one record starts with C009, for condition 9 with its number padded to three
        ' digits.
        Dim c9 As String = File.ReadAllLines(Path.Combine(d, "d.01s"), Cp850).Single(Function(z) z.StartsWith("C009"))
        Assert.Equal("01", c9.Substring(15, 2))
    End Sub

    ''' <summary>A document of type C with 291.101's subquantity (price type E) in the given groups and the given head.</summary>
    Friend Shared Function Dok(gruppen As String, head As String) As BauSIA451.clsPBXF.DokPBXF
        Dim p As New BauSIA451.clsPBXF
        ' The head text is inserted after D. The single subquantity has quantity 2.5 and price
        ' 3.25 of type E, and its G element takes the given attributes.
        p.Dok_XMLString = "<PBXF><Head><D DT=""C""/>" & head & "</Head><Body><K N=""291"" V=""2020"" T=""Eigene Arbeiten""><P N=""101""><L M=""h"" P=""1"">" &
            "<T><M M=""2.5""/><P P=""3.25"" A=""E""/><G " & gruppen & "/></T></L></P></K></Body></PBXF>"
        ' Dok gives the document parsed by the Dok_XMLString setter.
        Return p.Dok
    End Function

    <Fact>
    Public Sub Export_of_AV_groups_without_used_variant_or_AV_classification()
        ' Group X's variant is used by no position (no primary variant); then no AV classification.
        Assert.NotNull(New BauSIA451.clsIfA92().Save_Dok_to_String(Dok("G=""X""", "<G><AV><G C=""X"" T=""Gruppe X""><V C=""1"" T=""V1""/></G></AV></G>"), "", "", ""))
        ' The same group on the position, but with no AV classification in the head at all.
        Assert.NotNull(New BauSIA451.clsIfA92().Save_Dok_to_String(Dok("G=""X""", ""), "", "", ""))
    End Sub

    <Fact>
    Public Sub Second_export_by_one_instance_takes_its_own_cost_and_element_group_texts()
        Dim x As New BauSIA451.clsIfA92
        x.Save_Dok_to_String(Dok("K=""1"" E=""A""", "<G><K><K C=""1"" T=""Erdarbeiten""/></K><E><E C=""A"" T=""Aushub""/></E></G>"), "", "", "")
        ' The same instance exports a second document whose cost and element group lists are
        ' empty.
        Dim s As String = x.Save_Dok_to_String(Dok("K=""2"" E=""B""", "<G><K/><E/></G>"), "", "", "")
        ' Codes with no text of their own appear as "Text [code]". They do not take the texts
        ' Erdarbeiten and Aushub left from the first call.
        Assert.Contains("Text [2]", s)
        Assert.Contains("Text [B]", s)
    End Sub

    <Fact>
    Public Sub Import_reads_a_positions_subquantities_after_its_classifications()
        ' Reserve position 291.101: a subquantity (G6) in object H1, and a classification line (G4).
        Dim f As String = New BauSIA451.clsIfA92().Save_Dok_to_String(Dok("O=""H1""", ""), "", "", "")
        Dim i As New BauSIA451.clsIfA92_SIA451
        Dim s As String = Nothing, n, v As Integer, b As Boolean, m As Double
        ' Adds a classification line just before the final Z record, which puts it after the
        ' position's subquantity line. The 19 characters of "G291   000101    H1" plus 22 spaces
        ' place the kind 4 at index 41, the same column as the kinds 3 and 5 checked in the export
        ' test.
        Assert.True(i.Import_Initialize(f.Replace(vbCrLf & "Z", vbCrLf & "G291   000101    H1" & Space(22) & "4" & vbCrLf & "Z")))
        ' A fresh SME object is set before any record is read.
        i.SME = New BauSIA451.clsIfA92_SME()
        ' AndAlso runs each reader only if the one before it succeeded. All the ByRef string
        ' outputs go into s and are discarded.
        Assert.True(i.Import_Kapitel(n, v, s) AndAlso i.Import_Position(n, s) AndAlso i.Import_VBGliederung(s, s, s, s, s, s, s, b))
        ' The only classification has been read, so a second call gives False.
        Assert.False(i.Import_VBGliederung(s, s, s, s, s, s, s, b))
        ' Although it stands earlier in the text, the subquantity is read after the
        ' classification.
        Assert.True(i.Import_Teilmenge(False, m, s, 0, s, s, s, s, s, s, s, s, n, s, v))
        ' The 2.5 is the quantity that Dok wrote.
        Assert.Equal(2.5, m)
    End Sub

    <Fact>
    Public Sub Pbxf_keeps_its_document_on_a_failed_load_and_saves_a_time_without_date()
        Dim p As New BauSIA451.clsPBXF
        p.Dok_XMLString = "<PBXF><Head><D DT=""C"" LÄ=""12:30:00""/></Head></PBXF>"
        ' Unclosed XML: the load fails.
        p.Dok_XMLString = "<PBXF><Head>"
        ' The first document is still there, and its time-only LÄ is written back with no date
        ' added.
        Assert.Contains("LÄ=""12:30:00""", p.Dok_XMLString)
    End Sub

End Class
