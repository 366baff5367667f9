Imports System.IO
Imports Xunit

''' <summary>007 IxraRo as its calling program starts it: IxraRo.exe &lt;parameter file&gt; &lt;today's key&gt;,
''' against the licence stand-in (stubs/Services), which refuses; and its licence and catalogue files.</summary>
Public Class P007Tests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own folder.
    ''' Field initializers run in order, so folder exists before lan, temp and status are built from
    ''' it.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()
    ''' <summary>
    ''' lan and temp are created beforehand so the program's folder checks pass. Tests later assert
    ''' that they stay empty.
    ''' </summary>
    Private ReadOnly lan As String = Directory.CreateDirectory(Path.Combine(folder, "lan")).FullName
    Private ReadOnly temp As String = Directory.CreateDirectory(Path.Combine(folder, "temp")).FullName
    ''' <summary>
    ''' status is handed to the program as fileError. The program reports its outcome as lines in
    ''' this file.
    ''' </summary>
    Private ReadOnly status As String = Path.Combine(folder, "status.txt")

    ''' <summary>Runs the copy of 007 pointed at url with the parameter lines (fileError first) and args;
    ''' gives the status file's lines (Nothing if none was written).</summary>
    Private Function Call007(ByVal url As String, ByVal args As String, ByVal ParamArray lines() As String) As String()
        ' Each call makes a fresh copy whose .config points at url, so the program talks only to
        ' the given server.
        Dim exe As String = CopyProgram("007_IxraRo", "IxraRo.exe", url)
        ' The fileError line always comes first. ParamFile writes param.txt into folder, replacing
        ' the file from an earlier call in the same test.
        Dim p As String = ParamFile(folder, {"fileError=" & status}.Concat(lines).ToArray())
        ' The exit code must be 0 even when the command fails, because failures show only in the
        ' status file. display:=True runs the program under xvfb-run.
        Assert.Equal(0, Run(exe, """" & p & """ " & args, display:=True).ExitCode)
        Return If(File.Exists(status), File.ReadAllLines(status), Nothing)
    End Function

    ''' <summary>
    ''' These are the workstation ID and the two folders that the file-handling commands read. "get
    ''' licence info" is called without them.
    ''' </summary>
    Private Function Folders() As String()
        Return {"workstationID=1002-admin", "pathLANLAVIKFolder=" & lan, "pathTempFolder=" & temp}
    End Function

    <Fact>
    Public Sub LicenceCommandsWriteTheServiceRefusal()
        ' The server has no data folder. Its Log collects every request path and body the program
        ' sends, which the asserts below search.
        Using s As New Services()
            Dim ids As String() = {"customerID=123456", "licenceID=7654321"}
            ' asked is the opening every unlock request must carry. Only the closing element
            ' differs by command: getLicenceUnlockInfo, unSubscribeWorkStation or
            ' getSubscribedWorkStations.
            Dim asked As String = "<customerID>123456</customerID><licenseID>7654321</licenseID>"

            Assert.Equal({"Fehler Lizenz-Information", "Kein Zugriff auf diese Lizenz [getLicenceInfo]"}, Call007(s.Url, TodayKey(), {"command=get licence info"}.Concat(ids).ToArray()))
            Assert.Contains("/licence17/getLicenceInfo <?xml", s.Log)

            Dim refused As String() = {"Fehler Lizenzierung LANLAVIK-Online", "Unkorrekte Kundennummer (123456) oder Lizenznummer (7654321)."}
            Assert.Equal(refused, Call007(s.Url, TodayKey(), {"command=register customer"}.Concat(ids).Concat(Folders()).ToArray()))
            Assert.Contains(asked & "<workStationID>1002-admin</workStationID></getLicenceUnlockInfo>", s.Log)

            ' For subscribe and unsubscribe, workstationID_user wins over workstationID: the
            ' request carries "ws 3 x", spaces kept, not 1002-admin.
            Dim user As String() = {"workstationID_user=ws 3 x", "workstationNr_user=3"}
            Assert.Equal(refused, Call007(s.Url, TodayKey(), {"command=subscribe workstation"}.Concat(ids).Concat(Folders()).Concat(user).ToArray()))
            Assert.Contains(asked & "<workStationID>ws 3 x</workStationID></getLicenceUnlockInfo>", s.Log)

            ' The third line of the unsubscribe error has no fixed text. It is only checked to
            ' contain the licence number.
            Dim answer As String() = Call007(s.Url, TodayKey(), {"command=unsubscribe workstation"}.Concat(ids).Concat(Folders()).Concat(user).ToArray())
            Assert.Equal({"Fehler Lizenzierung LANLAVIK-Online", "Fehler [unSubscribeWorkStation] : "}, answer.Take(2))
            Assert.Contains("7654321", answer(2))
            Assert.Contains(asked & "<workStationID>ws 3 x</workStationID></unSubscribeWorkStation>", s.Log)

            answer = Call007(s.Url, TodayKey(), {"command=get workstations"}.Concat(ids).Concat(Folders()).ToArray())
            Assert.Equal({"Fehler Lizenzierung LANLAVIK-Online", "Fehler [getSubscribedWorkStations] : "}, answer.Take(2))
            Assert.Contains(asked & "</getSubscribedWorkStations>", s.Log)

            ' None of the refused commands leaves files in lan or temp, and none writes the status
            ' path with a doubled ".txt".
            Assert.Empty(Directory.GetFiles(lan))
            Assert.Empty(Directory.GetFiles(temp))
            Assert.False(File.Exists(status & ".txt"))
        End Using
    End Sub

    <Fact>
    Public Sub DownloadWithoutSignatureFilesWritesTheConnectError()
        Using s As New Services()
            ' With no signature files, the download ends before any /PartnerService17 request. lan
            ' gets no files or subfolders.
            Assert.Equal({"LUI's", "Fehlende oder unkorrekte LUI's."}, Call007(s.Url, TodayKey(), {"command=download NPK versions", "language=de"}.Concat(Folders()).ToArray()))
            Assert.DoesNotContain("/PartnerService17", s.Log)
            Assert.Empty(Directory.GetFileSystemEntries(lan))
        End Using
    End Sub

    <Fact>
    Public Sub BadParametersWriteTheirError()
        ' The port was free and its listener stopped, so nothing answers at url. These calls must
        ' end at the parameter checks.
        Dim url As String = "http://127.0.0.1:" & FreePort()
        ' pathTempFolder names a folder that does not exist, and the error's second line names
        ' that folder. The next call omits pathLANLAVIKFolder.
        Assert.Equal({"Der Ordner existiert nicht.", "Ordner: " & Path.Combine(folder, "nope")},
                     Call007(url, TodayKey(), "command=download BKP", "pathTempFolder=" & Path.Combine(folder, "nope"), "pathLANLAVIKFolder=" & lan))
        Assert.Equal({"Fehler", "Der Ausgabe-Ordner muss definiert sein."}, Call007(url, TodayKey(), "command=download BKP", "pathTempFolder=" & temp))
    End Sub

    <Fact>
    Public Sub LicenceFileKeepsItsTextAndADamagedOneGivesNothing()
        Dim cl1 As New IxraRo.clsLANLAVIKFileLicence
        Dim f As String = Path.Combine(folder, "CRBlic_csd.cl1")
        ' A short text is saved first, so the following save must replace it rather than append. 0
        ' means success.
        Assert.Equal(0, cl1.LANLAVIKFileLic_Save(f, "alt"))
        ' Tabs, an LF and the non-ASCII "ä" must all survive the round trip.
        Dim text As String = "WS1" & vbTab & "1" & vbLf & "NPK" & vbTab & "de" & vbTab & "Fläche"
        Assert.Equal(0, cl1.LANLAVIKFileLic_Save(f, text))
        Assert.Equal(text, cl1.LANLAVIKFileLic_Load(f))

        Dim b As Byte() = File.ReadAllBytes(f)
        ' Dropping the last 10 bytes makes Load give Nothing, the same as for a missing file. The
        ' catalogue class below gives "" instead.
        File.WriteAllBytes(f, b.Take(b.Length - 10).ToArray())
        Assert.Null(cl1.LANLAVIKFileLic_Load(f))
        Assert.Null(cl1.LANLAVIKFileLic_Load(Path.Combine(folder, "fehlt.cl1")))
    End Sub

    <Fact>
    Public Sub CatalogueFileKeepsItsTextAndADamagedOneGivesEmpty()
        Dim cat As New IxraRo.clsLANLAVIKFileCatalogue
        Dim f As String = Path.Combine(folder, "LANLAVIK17de_csd.cc1.bin")
        Assert.Equal(0, cat.LANLAVIKFileCat_Save(f, "alt"))
        Dim text As String = "<NPKKV><K N=""241"" T=""Gipserarbeiten: Innenputze""/></NPKKV>"
        Assert.Equal(0, cat.LANLAVIKFileCat_Save(f, text))
        Assert.Equal(text, cat.LANLAVIKFileCat_Load(f))

        ' Only the first 20 bytes are kept. Load then gives an empty string, not Nothing.
        File.WriteAllBytes(f, File.ReadAllBytes(f).Take(20).ToArray())
        Assert.Equal("", cat.LANLAVIKFileCat_Load(f))
    End Sub

End Class
