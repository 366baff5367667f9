Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>
''' Drives 003's window inside an application domain of its own, loaded from a copied program
''' folder: My.Application.Info.DirectoryPath is that folder (BauCtxAct.exe and its .config beside
''' it) and the registry is read anew from MONO_REGISTRY_PATH. Each message box is read and closed
''' by a timer, so none blocks.
''' </summary>
Public Class P003FormDriver
    Inherits MarshalByRefObject

    Private mForm As Form
    Private ReadOnly mMessages As New List(Of String)

    ''' <summary>Shows frmMain (its Load reads the registry), sets the fields given as name/value pairs and clicks the button.</summary>
    Public Function Click(ByVal program As String, ByVal button As String, ByVal fields() As String) As String()
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub() CloseMessageBoxes(mMessages)
        t.Start()
        mForm = CType(Activator.CreateInstance(Assembly.LoadFile(program).GetType("BauCtxActualization.frmMain")), Form)
        mForm.Show()
        For i As Integer = 0 To fields.Length - 1 Step 2
            Dim c As Control = mForm.Controls.Find(fields(i), True)(0)
            If TypeOf c Is RadioButton Then CType(c, RadioButton).Checked = True Else c.Text = fields(i + 1)
        Next
        CType(mForm.Controls.Find(button, True)(0), Button).PerformClick()
        Application.DoEvents()
        t.Stop()
        Return mMessages.ToArray()
    End Function

    Public Function Visible() As Boolean
        Return mForm.Visible
    End Function

End Class

''' <summary>One copy of 003 with BauCtxAct.exe beside it, pointed at the stand-in, for all tests.</summary>
Public Class P003Program
    Implements IDisposable
    Public ReadOnly Server As New Services(P008Tests.PrdData())
    Public ReadOnly Program As String = CopyProgram("003_BauCtxActualization", "BauCtxActualization.exe", Server.Url)

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class

''' <summary>003 BauCtxActualization from its start: the hand-off to 008.</summary>
Public Class P003LaunchTests
    Implements IClassFixture(Of P003Program), IDisposable

    Private ReadOnly mProgram As String
    Private ReadOnly mRegistryPath As String = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
    Private ReadOnly mLanlavik As String

    ''' <summary>The registry value and the catalogue's LANLAVIK folder with its chapter list.</summary>
    Public Sub New(ByVal p As P003Program)
        mProgram = p.Program
        Dim catalogs As String = NewFolder()
        mLanlavik = Path.Combine(catalogs, "LANLAVIK")
        Directory.Move(P008Tests.Catalogue(), mLanlavik)
        Dim registry As String = NewFolder()
        SetRegistry(registry, "SOFTWARE\Valdalor\Bau\7", "Catalogs", catalogs)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", registry)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", mRegistryPath)
    End Sub

    ''' <summary>The driver in a new domain, loaded from the built Tests.dll, not from the runner's
    ''' shadow copy (under Mono that copy's references would stand in for the copied program).</summary>
    Private Function Driver() As P003FormDriver
        Dim setup As New AppDomainSetup With {.ApplicationBase = Path.GetDirectoryName(mProgram), .ConfigurationFile = mProgram & ".config"}
        Dim domain As AppDomain = AppDomain.CreateDomain("003-" & Guid.NewGuid().ToString("N"), Nothing, setup)
        Return CType(domain.CreateInstanceFromAndUnwrap(New Uri(GetType(P003FormDriver).Assembly.CodeBase).LocalPath, GetType(P003FormDriver).FullName), P003FormDriver)
    End Function

    Private Function WaitForCache() As String()
        Dim until As Date = Now.AddSeconds(60)
        Dim c() As String = {}
        Do
            Threading.Thread.Sleep(500)
            If Directory.Exists(Path.Combine(mLanlavik, "ctx")) Then c = Directory.GetFiles(Path.Combine(mLanlavik, "ctx"), "ctx_PRDpos_*.cache")
        Loop Until c.Length > 0 OrElse Now > until
        Return c
    End Function

    <Fact>
    Public Sub StartNow_RunsBauCtxActWithTheFormsParameters()
        Dim d = Driver()
        Assert.Empty(d.Click(mProgram, "btnStartSofort", {"rbtnKapitel", "", "tbxKapitelVersionsjahr", "2020", "tbxKapitelSprache", "DE",
                                                "tbxKapitelNummer", "241", "tbxKapitelStand", "3", "tbxPRDValid", "7"}))
        Dim c = WaitForCache()
        Assert.Single(c)
        Assert.Equal("112300;241002", File.ReadAllText(c(0)))
        Assert.False(d.Visible())
    End Sub

End Class
