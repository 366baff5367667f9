Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Text
Imports Xunit

''' <summary>007 IxraRo behind the data service's login: the downloads of clsLANLAVIKOnline, called
''' as the console calls them once connected, against the data service's working replacement with
''' stubs/PartnerData; and the window's jobs on local files through the form's own buttons.</summary>
Public Class P007DataTests
    Implements IClassFixture(Of P007DataTests.StandIn)

    ''' <summary>
    ''' xUnit builds this once for the whole class through IClassFixture and disposes it after the
    ''' last test, so all tests share one data service rooted at stubs/PartnerData.
    ''' </summary>
    Public Class StandIn
        Implements IDisposable
        Public ReadOnly Svc As New Services(Path.Combine(RepoRoot, "stubs", "PartnerData"))
        Public Sub Dispose() Implements IDisposable.Dispose
            Svc.Dispose()
        End Sub
    End Class

    Private ReadOnly Url As String

    ''' <summary>
    ''' xUnit passes in the shared fixture; only its URL is kept, for Online to point the program's
    ''' settings at.
    ''' </summary>
    Public Sub New(ByVal s As StandIn)
        Url = s.Svc.Url
    End Sub

    ''' <summary>clsLANLAVIKOnline with its folders, its proxy pointed at the stand-in through
    ''' IxraRo's My.Settings (set here: under Mono an application domain with a copied IxraRo.exe.config
    ''' still gave the built-in URL); dialogue = the window's mode (My.Application.ProgramWithDialogue,
    ''' which only IxraRo's start sets).</summary>
    Private Function Online(ByVal folder As String, Optional ByVal dialogue As Boolean = False) As IxraRo.clsLANLAVIKOnline
        Dim ixraRo As Assembly = GetType(IxraRo.clsLANLAVIKOnline).Assembly
        ' MySettings.Default is one object for the whole process, so this URL stays set for every
        ' later test and for forms created afterwards.
        Settings()("LANLAVIKOnline10_ch_crbonline_crbpartner_PartnerService") = Url & "/PartnerService17"
        ' The Application property of MyProject is static and non-public, so it is reached by
        ' reflection; ProgramWithDialogue is a public field on the object that property returns.
        Dim app As Object = ixraRo.GetType("IxraRo.My.MyProject").GetProperty("Application", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        app.GetType().GetField("ProgramWithDialogue").SetValue(app, dialogue)
        ' TempFolder and LANLAVIKFolder both point at the test folder, so every download lands
        ' where the asserts look.
        Return New IxraRo.clsLANLAVIKOnline With {.WorkstationID = "WS1", .LANLAVIKFolder = folder, .TempFolder = folder}
    End Function

    ''' <summary>IxraRo's My.Settings.</summary>
    Private Shared Function Settings() As Configuration.ApplicationSettingsBase
        Return CType(GetType(IxraRo.clsLANLAVIKOnline).Assembly.GetType("IxraRo.My.MySettings").GetProperty("Default").GetValue(Nothing), Configuration.ApplicationSettingsBase)
    End Function

    ''' <summary>The text of a .cc2 file (a zip whose first 4 bytes read "CC2 ", entry "f").</summary>
    Private Shared Function Cc2Text(ByVal f As String) As String
        Dim b() As Byte = File.ReadAllBytes(f)
        Assert.Equal("CC2 ", Encoding.ASCII.GetString(b, 0, 4))
        ' This writes the standard zip local-header signature ("PK", then 3 and 4) over the marker
        ' so that ZipArchive accepts the array; the assert above makes sure the marker was there.
        b(0) = 80 : b(1) = 75 : b(2) = 3 : b(3) = 4
        ' The MemoryStream wraps the patched array, so the file on disk stays as it was.
        Using z As New ZipArchive(New MemoryStream(b)), r As New StreamReader(z.GetEntry("f").Open())
            Return r.ReadToEnd()
        End Using
    End Function

    Private Shared Function Cc2(ByVal f As String) As XElement
        Return XElement.Parse(Cc2Text(f))
    End Function

    Private Shared Function Lines(ByVal s As String) As String()
        ' Splitting on CR and LF separately and removing empty entries turns CRLF, LF and CR
        ' endings into the same lines, and it drops blank lines.
        Return s.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub Version_lists_are_computed_from_the_data_folder()
        Dim o = Online(NewFolder())
        Assert.Equal(0, o.Download_NPKVersionen("de"))
        ' InfoTXT is read right after each download call, because the next call fills it again.
        Assert.Equal({"NPK" & vbTab & "2020", "NPK" & vbTab & "2022"}, Lines(o.InfoTXT))
        Assert.Equal(0, o.Download_KapitelVersionen(241, "de"))
        ' There is one line for each version of chapter 241, each with three tab-separated fields,
        ' in the same year order as the NPK list.
        Assert.Equal({"2020" & vbTab & "2019" & vbTab & "2", "2022" & vbTab & "2021" & vbTab & "0"}, Lines(o.InfoTXT))
        Assert.Equal(0, o.Download_GLDVersionen("de"))
        ' The classification list comes back in this fixed order, each entry with the year 2020.
        Assert.Equal({"BKP", "SKP", "MKP", "EKG", "eBKP-H", "eBKP-T"}.Select(Function(t) t & vbTab & "2020"), Lines(o.InfoTXT))
    End Sub

    <Fact>
    Public Sub Chapter_list_and_chapter_cc2_hold_positions_and_variables_and_a_second_download_replaces_them()
        Dim d As String = NewFolder()
        Dim o = Online(d)
        ' The file name carries the two-digit year and the language, so 2020 and de give
        ' LANLAVIK20de_csd.cc2.
        Assert.Equal(0, o.Download_NPKKapitelVerzeichnis("de", 2020, d))
        Dim csd As XElement = Cc2(Path.Combine(d, "LANLAVIK20de_csd.cc2"))
        Assert.Contains("Ortbetonbau", csd.ToString())
        ' The chapter list filled by the directory download holds only chapter 241, the one
        ' chapter the data folder has.
        Assert.Equal({241}, o.Liste_NPKKapitel_in_Verzeichnis)

        ' Running the same download twice checks that the second write replaces the .cc2 and does
        ' not add a second copy of every position.
        For i As Integer = 1 To 2
            Assert.Equal(0, o.Download_NPKKapitel(241, "de", 2020, d))
            Dim ws As XElement = Cc2(Path.Combine(d, "LANLAVIK20de_ws241.cc2"))
            Dim pos = ws.Element("Body").Elements("I").ToList()
            Assert.Equal({"100000", "110000", "111000", "111100", "111101", "112000"}, pos.Select(Function(p) p.@N))
            ' pos(4) is position 111101, the only one checked for a unit and a variable.
            Assert.Equal("m2", pos(4).@M)
            Assert.Equal("Dicke mm", pos(4).Element("V").@T)
            Assert.Equal("119,111", pos(5).@R)
            Assert.Equal("111101|1250|0|750", ws.Element("Head").Element("PriceInformations").Element("Prices").Value)
            Assert.Equal("Gilt für Hochbau", ws.Element("Head").Element("Comment").Element("R").@T)
        Next
        ' A .cc2 that can't be written (held open elsewhere): the download fails, not 0.
        Using held As New FileStream(Path.Combine(d, "LANLAVIK20de_ws241.cc2"), FileMode.Open, FileAccess.Read, FileShare.None)
            Assert.ThrowsAny(Of IOException)(Function() o.Download_NPKKapitel(241, "de", 2020, d))
        End Using
        ' A chapter the data folder lacks: no file, the error says so.
        Assert.Equal(1, o.Download_NPKKapitel(242, "de", 2020, d))
        ' The failure sets ErrorText as well as returning 1.
        Assert.Equal("Problem beim Download.", o.ErrorText)
        Assert.False(File.Exists(Path.Combine(d, "LANLAVIK20de_ws242.cc2")))
    End Sub

    <Fact>
    Public Sub NPK_BKP_info_and_SIATEST_file_downloads()
        Dim d As String = NewFolder()
        Dim o = Online(d)
        Assert.Equal(0, o.Download_NPK_BKP("de", 2020, d))
        ' The info .cc2 keeps LF endings and the umlaut intact.
        Assert.Equal("241111  211" & vbLf & "241112  212" & vbLf & "Zürich" & vbLf, Cc2Text(Path.Combine(d, "LANLAVIK20de_fvnb.cc2")))

        Assert.Equal(0, o.Download_NPKInfo(241, "de", 2020, "Info", d))
        Assert.Equal("%PDF-1.4 Info 241" & vbLf, Encoding.ASCII.GetString(o.InfoPDF))
        ' An info kind that the data folder lacks gives 1 instead of 0.
        Assert.Equal(1, o.Download_NPKInfo(241, "de", 2020, "Impressum", d))

        Assert.Equal(0, o.Download_SIATEST_Katalogsdatei("SIATEST_NPK.zip", "npk2020.kdf", "de", 2020, d))
        Assert.Equal("NPK-Katalog 2020" & vbCrLf, File.ReadAllText(Path.Combine(d, "npk2020.kdf")))
        ' Each failing case has its own code: an entry name the zip lacks gives 4, and the same
        ' entry asked for 2022 gives 3.
        Assert.Equal(4, o.Download_SIATEST_Katalogsdatei("SIATEST_NPK.zip", "npk2019.kdf", "de", 2020, d))
        Assert.Equal(3, o.Download_SIATEST_Katalogsdatei("SIATEST_NPK.zip", "npk2020.kdf", "de", 2022, d))
    End Sub

    <Fact>
    Public Sub Eye_catcher_drawing_TIFF_becomes_a_96_pixel_JPEG()
        Dim d As String = NewFolder()
        Dim o = Online(d)
        ' Drawing 99999 is asked for as well, and the file list below shows that it writes
        ' nothing.
        o.Download_Blickfangzeichnung("13592", d)
        o.Download_Blickfangzeichnung("99999", d)
        Assert.Equal({"welnonex13592.jpg"}, Directory.GetFiles(d).Select(Function(f) Path.GetFileName(f)))
        Using img As Image = Image.FromFile(Path.Combine(d, "welnonex13592.jpg"))
            Assert.Equal(Imaging.ImageFormat.Jpeg, img.RawFormat)
            ' The written JPEG measures 96 by 48 pixels.
            Assert.Equal(New Size(96, 48), img.Size)
        End Using
    End Sub

    <Fact>
    Public Sub BKP_newest_year_from_the_version_list()
        Dim d As String = NewFolder()
        Dim o = Online(d)
        ' Year 0 lets the version list choose the year: the newest BKP year there is 2020, hence
        ' bcc20 in the file name.
        Assert.Equal(0, o.Download_BKP("BKP", "de", 0, d))
        Dim x As XElement = Cc2(Path.Combine(d, "LANLAVIKde_bcc20.cc2"))
        Assert.Equal("BKP 2020", x.Element("Head").Element("Classification").@Title)
        Assert.Equal({"2", "21"}, x.Element("Body").Elements("I").Select(Function(p) p.@C))
        ' French gives -1 instead of a file, and ErrorText reports the missing licence.
        Assert.Equal(-1, o.Download_BKP("BKP", "fr", 0, d))
        Assert.Equal("Keine Lizenz vorhanden", o.ErrorText)
    End Sub

    <Fact>
    Public Sub EKG_and_eBKP_structures()
        Dim d As String = NewFolder()
        Dim o = Online(d)
        ' EKG with year 0 also takes 2020 from the version list, which gives cce20.
        Assert.Equal(0, o.Download_EKG("de", 0, d))
        Dim ekg As XElement = Cc2(Path.Combine(d, "LANLAVIKde_cce20.cc2"))
        Assert.Equal({"C", "C1"}, ekg.Element("Body").Elements("I").Select(Function(p) p.@C))
        Assert.Equal("inkl. Fundamente", ekg.Element("Body").Elements("I")(1).@H)

        Assert.Equal(0, o.Download_eBKP("eBKP-H", "de", 2020, d))
        Dim x As XElement = Cc2(Path.Combine(d, "LANLAVIKde_cceb20.cc2"))
        ' C1 has cost examples: left out; C2 has no short reference: its reference leads the hint.
        Dim pos = x.Element("Body").Elements("I").ToList()
        Assert.Equal({"C", "C2"}, pos.Select(Function(p) p.@C))
        Assert.Equal("GF", pos(0).@R)
        Assert.Equal("Wandfläche" & vbLf & vbLf & "tragend", pos(1).@Q)
        Assert.Equal("MTK", x.Element("Head").Element("Units").Element("Unit").@U)
    End Sub

    <Fact>
    Public Sub Unknown_command_names_the_command_not_the_key()
        Dim d As String = NewFolder()
        Dim status As String = Path.Combine(d, "status.txt")
        ' The parameter file is passed quoted as one argument, followed by the day's key; the
        ' outcome goes to the status file named by fileError.
        Run(Exe("007_IxraRo", "IxraRo.exe"), """" & ParamFile(d, "command=download nothing", "fileError=" & status,
            "pathTempFolder=" & d, "pathLANLAVIKFolder=" & d, "workstationID=WS1") & """ " & TodayKey(), display:=True)
        ' The second line of the status file quotes the unknown command text itself.
        Assert.Equal({"LANLAVIK-Online", "Unbekannter Befehl (download nothing)"}, File.ReadAllLines(status))
    End Sub

    ' ------------------------------------------------------------------ the window

    ''' <summary>Presses a button of the window (WindowDriver) with the base folder, German and the year 2020
    ''' (the tests tab's year box: year) on the tests tab and the year's processing tab (data folder base/2020/de).</summary>
    Private Shared Function Press(ByVal base As String, ByVal button As String, Optional ByVal year As String = "2020") As List(Of String)
        Return PressButton(Function() New IxraRo.Form1(),
            Sub(f)
                ' Find searches child controls recursively; taking element 0 throws if a name is
                ' missing, which fails the test at once.
                Dim c = Function(name As String) f.Controls.Find(name, True)(0)
                c("tbxLANLAVIKOnlineFolder").Text = base
                c("tbxJahr").Text = year
                ' Both language buttons are set: rbnDe for the tests tab and rbnCRBxxDe for the
                ' year's processing tab.
                CType(c("rbnDe"), RadioButton).Checked = True
                CType(c("rbnCRBxxDe"), RadioButton).Checked = True
                c("tbxCRBxxJahr").Text = "2020"
            End Sub, button)
    End Function

    ''' <summary>The one file of a cabinet, unpacked with gcab.</summary>
    Private Shared Function CabFile(ByVal cab As String) As Byte()
        Dim d As String = NewFolder()
        ' gcab -x extracts into the folder given by -C, and the cabinet is expected to hold a
        ' single member named f.
        Using p As Process = Process.Start(New ProcessStartInfo("gcab", "-x -C """ & d & """ """ & cab & """") With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
        Return File.ReadAllBytes(Path.Combine(d, "f"))
    End Function

    Private Shared Sub CmdOnPath()
        Dim stub As String = Path.Combine(RepoRoot, "stubs", "CMD")
        ' The prefix check keeps PATH from gaining a copy each time, because the change lasts for
        ' the whole test process.
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(stub) Then
            Environment.SetEnvironmentVariable("PATH", stub & ":" & Environment.GetEnvironmentVariable("PATH"))
        End If
    End Sub

    <Fact>
    Public Sub Window_mode_chapter_download_writes_cc1_bin_that_NSR_and_Textpositionsast_read()
        CmdOnPath()
        Dim base As String = NewFolder()
        Dim d As String = Path.Combine(base, "2020", "de")
        Directory.CreateDirectory(Path.Combine(d, "CC1"))
        ' Window mode makes the downloads write a .cc1.bin in CC1 plus an (xml) copy, and no .cc2.
        Dim o = Online(d, dialogue:=True)
        Assert.Equal(0, o.Download_NPKKapitelVerzeichnis("de", 2020, d))
        Assert.Equal(0, o.Download_NPKKapitel(241, "de", 2020, d))
        Dim cat As New IxraRo.clsLANLAVIKFileCatalogue
        Assert.Contains("N=""111101""", cat.LANLAVIKFileCat_Load(Path.Combine(d, "CC1", "LANLAVIK20de_ws241.cc1.bin")))
        Assert.True(File.Exists(Path.Combine(d, "(xml)LANLAVIK20de_ws241.cc1.xml")))
        Assert.False(File.Exists(Path.Combine(d, "LANLAVIK20de_ws241.cc2")))

        Assert.Equal({"Die Aufbereitung der NPK-Stichwortregister ist fertig."}, Press(base, "btnCRBxxAufbereitenNSR"))
        Dim nsr As String = cat.LANLAVIKFileCat_Load(Path.Combine(d, "CC1", "LANLAVIK20de_fnsr.cc1.bin"))
        ' The text ends with LF, so the last element of the split is empty; the asserts below
        ' either leave it out or expect it.
        Dim n() As String = nsr.Split(CChar(vbLf))
        ' The ordinal sort makes this check independent of the order in which the lines were
        ' written, and the next assert checks that order on its own.
        Assert.Equal({"200" & vbTab & vbTab & "Rohbau", "240" & vbTab & vbTab & "Beton", "241" & vbTab & " 19" & vbTab & "Ortbetonbau",
                      "241" & vbTab & "1" & vbTab, "241" & vbTab & "100" & vbTab & "Schalungen", "241" & vbTab & "110" & vbTab & "Wände",
                      "241" & vbTab & "111" & vbTab & "Schalung Typ 2", "241" & vbTab & "112" & vbTab, "300" & vbTab & vbTab & "Ausbau",
                      "310" & vbTab & vbTab & "Innenausbau"}, n.Take(n.Length - 1).OrderBy(Function(z) z, StringComparer.Ordinal))
        ' Sorted: the groups 300 and 310, listed before the chapters, come after them.
        Assert.Equal({"300" & vbTab & vbTab & "Ausbau", "310" & vbTab & vbTab & "Innenausbau", ""}, n.Skip(n.Length - 3))
        ' The nsr cabinet holds the same text as UTF-8 with CRLF line endings.
        Assert.Equal(nsr.Replace(vbLf, vbCrLf), Encoding.UTF8.GetString(CabFile(Path.Combine(d, "CC1", "LANLAVIK20de_nsr.cc1.bin"))))

        ' The tests tab's NSR: the same lines from the folder NSR_de, written as lines of text.
        Dim nsrDe As String = Directory.CreateDirectory(Path.Combine(base, "2020", "x", "de", "NSR_de", "CC1")).Parent.FullName
        For Each c As String In {"csd", "ws241"}
            ' The tests tab works from copies of the directory and chapter files that the
            ' window-mode download wrote.
            File.Copy(Path.Combine(d, "CC1", "LANLAVIK20de_" & c & ".cc1.bin"), Path.Combine(nsrDe, "CC1", "LANLAVIK20de_" & c & ".cc1.bin"))
        Next
        Assert.Equal({"Die Datei ist kreiert."}, Press(base, "btnNSR"))
        Assert.Equal(n.Take(n.Length - 1), File.ReadAllLines(Path.Combine(nsrDe, "LANLAVIK20de_nsr.cc1.txt")))
        ' Here the cabinet holds exactly the bytes of the .txt file.
        Assert.Equal(File.ReadAllBytes(Path.Combine(nsrDe, "LANLAVIK20de_nsr.cc1.txt")), CabFile(Path.Combine(nsrDe, "LANLAVIK20de_nsr.cc1.bin")))
        ' The year box as the folder check reads it: "2020a" is 2020.
        Assert.Equal({"Die Datei ist kreiert."}, Press(base, "btnNSR", "2020a"))

        ' Only 241.1.1.2 has no pure text position (digit of the ones place) below it.
        Assert.Equal({"", "", "241112000" & vbLf}, Press(base, "btnReinerTextpositionsast"))
    End Sub

    <Fact>
    Public Sub Window_shows_a_failed_connect_and_the_year_processing_reports_chapters_without_licence()
        Dim base As String = NewFolder()
        Dim d As String = Directory.CreateDirectory(Path.Combine(base, "2020", "de", "CC1")).Parent.FullName
        Online(d) ' the data service's URL for the windows made below
        ' The tests tab's chapter directory: no licence unlock info in the folder, so no connect.
        Assert.Equal({"Unkorrekte Workstation-ID."}, Press(base, "NPKKapitelVerzeichnis"))

        ' The year's NPK step (behind its login; in the window's mode, set on the window's thread) with a
        ' login folder holding no licence: no chapter is licensed, each one of the directory is named and
        ' none is downloaded.
        Dim login As String = NewFolder()
        Assert.Equal({"Ich habe offensichtlich die Lizenz für folgendes Kapitel nicht:" & vbCrLf & "241 de 2020"},
                     PressButton(Function() New IxraRo.Form1(), Nothing, Nothing,
                                 Sub(f)
                                     ' Online is called on the window's thread because
                                     ' ProgramWithDialogue is kept per thread, so a value set on
                                     ' the test thread would not reach the method.
                                     Online(d, dialogue:=True)
                                     ' The year's NPK step is private, so it is invoked by
                                     ' reflection with the data folder, the language, the year and
                                     ' the login folder.
                                     f.GetType().GetMethod("GesamtesJahrAufbereiten_NPK", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {d, "de", 2020, login})
                                 End Sub))
        ' The chapter directory is still written; only the unlicensed chapter is left out.
        Assert.True(File.Exists(Path.Combine(d, "CC1", "LANLAVIK20de_csd.cc1.bin")))
        Assert.False(File.Exists(Path.Combine(d, "CC1", "LANLAVIK20de_ws241.cc1.bin")))
    End Sub

    <Fact>
    Public Sub VerbBKP_writes_the_link_file_and_its_cabinet()
        CmdOnPath()
        Dim base As String = NewFolder()
        Dim d As String = Path.Combine(base, "2020", "de")
        Directory.CreateDirectory(Path.Combine(d, "CC1"))
        Directory.CreateDirectory(Path.Combine(d, "Alle Dateien"))
        ' The BHB2520 input is written as code page 850 bytes with CRLF endings.
        Dim bhb() As Byte = Encoding.GetEncoding(850).GetBytes("241111  211" & vbCrLf & "Zürich" & vbCrLf)
        File.WriteAllBytes(Path.Combine(d, "Alle Dateien", "BHB2520"), bhb)
        Assert.Equal({"Die Aufbereitung der Verbindungsdatei NPK zu BKP ist fertig."}, Press(base, "btnCRBxxAufbereitenVerbBKP"))
        ' The link file's text comes back decoded, with LF endings.
        Assert.Equal("241111  211" & vbLf & "Zürich" & vbLf, New IxraRo.clsLANLAVIKFileCatalogue().LANLAVIKFileCat_Load(Path.Combine(d, "CC1", "LANLAVIK20de_fvnb.cc1.bin")))
        ' The cabinet keeps the original code page 850 bytes unchanged, CRLF included.
        Assert.Equal(bhb, CabFile(Path.Combine(d, "CC1", "LANLAVIK20de_vnb.cc1.bin")))
        ' makecab fails (no such source file): no cabinet, and MakeCab says so.
        Assert.False(New IxraRo.vbxCabFile().MakeCab_WithOneFile(Path.Combine(d, "x.cab"), Path.Combine(d, "fehlt")))
        Assert.False(File.Exists(Path.Combine(d, "x.cab")))
    End Sub

    <Fact>
    Public Sub PRD2510_and_PRD_processing_merge_the_fixed_width_product_files()
        Dim base As String = NewFolder()
        Dim cp850 As Encoding = Encoding.GetEncoding(850)
        ' The record is fixed-width: a 6-character number, then fields 30, 60, 30, 4, 24, 15 and
        ' 15 wide, 184 characters in all.
        Dim prd2510 As String = "123456" & "Beton C25/30".PadRight(30) & "Zürich AG".PadRight(60) & "".PadRight(30) & "8000" &
            "Zürich".PadRight(24) & "044 000 00 00".PadRight(15) & "".PadRight(15)
        ' The merged record lists the PRD2510 fields trimmed and tab-separated, then the PRD2550
        ' text for the same number; the PRD2520 line is padded to 22 characters.
        Dim expected As String = "." & vbLf & "123456" & vbTab & "Beton C25/30" & vbTab & "Zürich AG" & vbTab & vbTab & vbTab & "8000" & vbTab &
            "Zürich" & vbTab & "044 000 00 00" & vbTab & vbTab & "Besonderheit" & vbTab & vbLf & "." & vbLf & "241111123456".PadRight(22) & vbLf & "." & vbLf
        Dim tests As String = Path.Combine(base, "2020", "x", "de")
        Dim year As String = Path.Combine(base, "2020", "de")
        ' The same three input files go to the tests tab's folder and to the year's Alle Dateien
        ' folder, one set for each job below.
        For Each folder As String In {tests, Path.Combine(year, "Alle Dateien")}
            Directory.CreateDirectory(folder)
            ' PRD2510 ends with byte 26 after its last line, and the expected text shows that the
            ' processing leaves it out.
            File.WriteAllBytes(Path.Combine(folder, "PRD2510"), cp850.GetBytes(prd2510 & vbCrLf).Concat({CByte(26)}).ToArray())
            File.WriteAllText(Path.Combine(folder, "PRD2520"), "241111123456" & vbCrLf, cp850)
            ' PRD2550 begins with an empty line, which adds nothing to the result.
            File.WriteAllText(Path.Combine(folder, "PRD2550"), vbCrLf & "123456Besonderheit" & vbCrLf, cp850)
        Next
        Directory.CreateDirectory(Path.Combine(year, "CC1"))
        Dim cat As New IxraRo.clsLANLAVIKFileCatalogue
        Assert.Equal({"OK, die PRD-Datei erstellt."}, Press(base, "btnPRD2510"))
        ' The tests tab writes a plain .cc1 beside its inputs.
        Assert.Equal(expected, cat.LANLAVIKFileCat_Load(Path.Combine(tests, "LANLAVIK20de_pr.cc1")))

        Assert.Equal({"Die Aufbereitung der PRD-Datei ist fertig."}, Press(base, "btnCRBxxAufbereitenPRD"))
        Assert.Equal(expected, cat.LANLAVIKFileCat_Load(Path.Combine(year, "CC1", "LANLAVIK20de_fprd.cc1.bin")))
        ' The year step writes the same text under two names in CC1.
        Assert.Equal(expected, cat.LANLAVIKFileCat_Load(Path.Combine(year, "CC1", "LANLAVIK20de_pr.cc1.bin")))
    End Sub

    <Fact>
    Public Sub Drawings_comparison_keeps_the_drawings_that_differ_from_their_published_copy()
        Dim data As String = NewFolder()
        Dim published As String = Directory.CreateDirectory(Path.Combine(data, "drawings", "published")).FullName
        Dim base As String = NewFolder()
        Dim drawings As String = Directory.CreateDirectory(Path.Combine(base, "2020", "de", "Drawings")).FullName
        ' Drawing 13592 is copied unchanged, so it matches its published copy and must not be
        ' kept.
        File.Copy(Path.Combine(RepoRoot, "stubs", "PartnerData", "drawings", "published", "welnonex13592.jpg.bin"), Path.Combine(published, "welnonex13592.jpg.bin"))
        File.Copy(Path.Combine(published, "welnonex13592.jpg.bin"), Path.Combine(drawings, "welnonex13592.jpg.bin"))
        File.WriteAllText(Path.Combine(published, "welnonex00002.jpg.bin"), "published")
        ' Drawing 00002 differs from its published copy and 00003 has none, so these two are the
        ' ones expected in Drawings_New.
        File.WriteAllText(Path.Combine(drawings, "welnonex00002.jpg.bin"), "changed")
        File.WriteAllText(Path.Combine(drawings, "welnonex00003.jpg.bin"), "new")
        Using svc As New Services(data)
            ' A second service is rooted at this test's data folder, and the drawing base address
            ' in the shared settings points at it.
            Settings()("BFZ_BaseAddress") = svc.Url & "/Drawings/"
            Assert.Equal({"Der Abgleich der Blickfangzeichnungen ist fertig."}, Press(base, "btnCRBxxAufbereitenBFZabgleichen"))
        End Using
        Assert.Equal({"welnonex00002.jpg.bin", "welnonex00003.jpg.bin"}, Directory.GetFiles(Path.Combine(base, "2020", "de", "Drawings_New")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub

    <Fact>
    Public Sub Umspeichern_turns_each_cc1_bin_into_a_ccz_bin_zip()
        Dim d As String = NewFolder()
        Call New IxraRo.clsLANLAVIKFileCatalogue().LANLAVIKFileCat_Save(Path.Combine(d, "LANLAVIK20de_ws241.cc1.bin"), "<LANLAVIK>ä</LANLAVIK>")
        ' The job asks first (OK/Cancel) and the window driver's closing of a box answers Cancel:
        ' here each box is answered OK.
        Using f As New IxraRo.Form1, ok As New Timer With {.Interval = 50}
            ' Message boxes are found by their form type name, and setting DialogResult closes
            ' each one with OK.
            AddHandler ok.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(m) m.GetType().Name = "MessageBoxForm").ToList().ForEach(Sub(m) m.DialogResult = DialogResult.OK)
            f.Show()
            f.Controls.Find("tbxCCZtempFolder", True)(0).Text = d
            ok.Start()
            CType(f.Controls.Find("btnUmspeichernCC1CCZ", True)(0), Button).PerformClick()
        End Using
        ' Only the .ccz.bin remains, so the .cc1.bin it was made from has been removed.
        Assert.Equal({"LANLAVIK20de_ws241.ccz.bin"}, Directory.GetFiles(d).Select(Function(x) Path.GetFileName(x)))
        ' The zip entry is named after the source file without its .bin ending and holds the text
        ' unchanged, ä included.
        Using z As New ZipArchive(File.OpenRead(Path.Combine(d, "LANLAVIK20de_ws241.ccz.bin"))), r As New StreamReader(z.GetEntry("LANLAVIK20de_ws241.cc1").Open())
            Assert.Equal("<LANLAVIK>ä</LANLAVIK>", r.ReadToEnd())
        End Using
    End Sub

End Class
