Imports System.IO
Imports Xunit

''' <summary>005 IxraRoRefresh: the console refresh through the built exe, the window's "Refresh" button
''' in an application domain of its own; both end at the licence stand-in's refusal.</summary>
Public Class P005Tests

    Private Const Ask As String = "/LicenceService17 http://www.crbnet.ch/licence17/getLicenceUnlockInfo"

    ''' <summary>A LANLAVIK folder under a new Catalogs folder with the LUI file of workstation WS3,
    ''' licence 815, customer 4711 (no signature beside it), last written daysOld days ago.</summary>
    Private Shared Function Catalogs(ByVal daysOld As Integer, Optional ByVal language As String = "de") As String
        Dim c As String = NewFolder()
        Dim l As String = Path.Combine(c, "LANLAVIK")
        Directory.CreateDirectory(l)
        Dim lui As String = Path.Combine(l, "CRBwslic_WS3_lui815.cl1")
        Assert.Equal(0, New IxraRoRefresh.clsLANLAVIKFileLicence().LANLAVIKFileLic_Save(lui,
            "<licenceunlockinfo><customer nr=""4711""/><licence nr=""815""><workstation>WS3</workstation>" &
            "<quantity language=""" & language & """>2</quantity></licence></licenceunlockinfo>"))
        File.SetLastWriteTime(lui, Now.AddDays(-daysOld))
        Return c
    End Function

    ''' <summary>Runs the console (no arguments) of a copy pointed at the stand-in, with Catalogs in its registry.</summary>
    Private Shared Sub RunConsole(ByVal s As Services, ByVal catalogsFolder As String)
        Dim reg As String = NewFolder()
        SetRegistry(reg, "Software\Valdalor\Bau\7", "Catalogs", catalogsFolder)
        Dim r As Result = Run(CopyProgram("005_IxraRoRefresh", "IxraRoRefresh.exe", s.Url), "",
                              New Dictionary(Of String, String) From {{"MONO_REGISTRY_PATH", reg}}, display:=True)
        Assert.Equal(0, r.ExitCode)
    End Sub

    Private Shared Sub AssertAskedAndNothingWritten(ByVal s As Services, ByVal catalogsFolder As String)
        Dim until As Date = Now.AddSeconds(10)
        Do Until s.Log.Contains(Ask) OrElse Now > until
            Threading.Thread.Sleep(100)
        Loop
        Assert.Contains(Ask, s.Log)
        Dim request As String = s.Log.Substring(s.Log.IndexOf(Ask))
        Assert.Contains("<customerID>4711</customerID><licenseID>815</licenseID><workStationID>WS3</workStationID>", request)
        Assert.DoesNotContain("/PartnerService17", s.Log)
        Assert.Equal({"CRBwslic_WS3_lui815.cl1"}, Directory.GetFiles(Path.Combine(catalogsFolder, "LANLAVIK")).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub Console_with_a_LUI_28_days_old_asks_the_licence_service_and_writes_nothing_on_refusal()
        Using s As New Services()
            Dim c As String = Catalogs(28)
            RunConsole(s, c)
            AssertAskedAndNothingWritten(s, c)
        End Using
    End Sub

    <Fact>
    Public Sub Console_without_an_old_LUI_or_with_another_language_asks_nothing()
        Using s As New Services()
            Dim c As String = Catalogs(27)
            RunConsole(s, c)
            ' Only de, fr and it are licensed languages.
            RunConsole(s, Catalogs(40, "en"))
            File.Delete(Path.Combine(c, "LANLAVIK", "CRBwslic_WS3_lui815.cl1"))
            RunConsole(s, c)
            Assert.DoesNotContain("/LicenceService17", s.Log)
        End Using
    End Sub

    ''' <summary>Starts a copy of 005 as its user does, with 1 2 3 4 5 6 7 (the domain's entry assembly, so
    ''' its settings come from the copy's .config), and presses "Refresh" in its window from a timer on
    ''' the window's own thread (My.Application, and so ProgramWithDialogue, is per thread).</summary>
    Public Class InDomain
        Inherits MarshalByRefObject
        Public Sub PressRefresh(ByVal program As String)
            Dim until As Date = Now.AddSeconds(60)
            Dim timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick,
                Sub()
                    If Application.OpenForms.Count = 0 Then Return
                    Dim f As Form = Application.OpenForms(0)
                    Dim b As Button = CType(f.Controls.Find("btnLesen", True)(0), Button)
                    ' The button takes a click once the window is shown and Load has shown the folder.
                    If Not (b.CanSelect AndAlso f.Controls.Find("tbxLANLAVIKOrdner", True)(0).Text <> "") AndAlso Now < until Then Return
                    timer.Stop()
                    b.PerformClick()
                    f.Close()
                End Sub
            timer.Start()
            AppDomain.CurrentDomain.ExecuteAssembly(program, {"1", "2", "3", "4", "5", "6", "7"})
        End Sub
    End Class

    <Fact>
    Public Sub Window_Refresh_asks_for_a_new_LUI_too_and_writes_nothing_on_refusal()
        Using s As New Services()
            Dim c As String = Catalogs(0)
            ' Mono reads MONO_REGISTRY_PATH once in each application domain: the new domain reads this one.
            Dim reg As String = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
            If String.IsNullOrEmpty(reg) Then
                reg = NewFolder()
                Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", reg)
            End If
            SetRegistry(reg, "Software\Valdalor\Bau\7", "Catalogs", c)
            Dim domain As AppDomain = AppDomain.CreateDomain("005", Nothing, New AppDomainSetup With {.ApplicationBase = AppContext.BaseDirectory})
            Try
                Dim w As InDomain = CType(domain.CreateInstanceAndUnwrap(GetType(InDomain).Assembly.FullName, GetType(InDomain).FullName), InDomain)
                w.PressRefresh(CopyProgram("005_IxraRoRefresh", "IxraRoRefresh.exe", s.Url))
            Finally
                AppDomain.Unload(domain)
            End Try
            AssertAskedAndNothingWritten(s, c)
        End Using
    End Sub

End Class
