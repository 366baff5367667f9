Imports System.IO
Imports Xunit

''' <summary>002 BauSLLicense as its calling program starts it: BauSLLicense.exe &lt;parameter file&gt; &lt;today's key&gt;,
''' against the user-licence stand-in (stubs/Services), which refuses.</summary>
Public Class P002Tests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder and result file.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()
    Private ReadOnly result As String = Path.Combine(folder, "result.txt")

    ''' <summary>Runs the copy of 002 pointed at url with the parameter lines (fileError first) and args.</summary>
    Private Function Call002(ByVal url As String, ByVal args As String, ByVal ParamArray lines() As String) As String
        ' Each call makes a new copy of the program, pointed at url.
        Dim exe As String = CopyProgram("002_BauSLLicense", "BauSLLicense.exe", url)
        ' fileError always comes first, before the test's own lines.
        Dim p As String = ParamFile(folder, {"fileError=" & result}.Concat(lines).ToArray())
        ' The quoted parameter file and then args, joined by one space. The exit code is 0 in
        ' every case tested here, including refused keys.
        Assert.Equal(0, Run(exe, """" & p & """ " & args, display:=True).ExitCode)
        Return File.ReadAllText(result)
    End Function

    <Fact>
    Public Sub CommandsGetTheServiceAnswer()
        Using s As New Services()
            Dim answer As String = Call002(s.Url, TodayKey(), "command=subscribe", "UserID=5001", "UserPassword=geheim", "UserName=Muster", "AppGUID=A-1")
            Assert.Contains("5001", answer)
            ' The log shows the SOAP action followed by the XML request.
            Assert.Contains("urn:BauUserLicenceService/UserLicenceSubscribe <?xml", s.Log)
            Assert.Contains("<UserLicenceSubscribe><UserID>5001</UserID><UserPassword>geheim</UserPassword><UserName>Muster</UserName><AppGUID>A-1</AppGUID>", s.Log)

            answer = Call002(s.Url, TodayKey(), "command=unsubscribe", "UserID=5002", "UserPassword=geheim", "UserName=Muster", "AppGUID=A-1")
            Assert.Contains("5002", answer)
            Assert.Contains("<UserLicenceUnsubscribe><UserID>5002</UserID>", s.Log)

            answer = Call002(s.Url, TodayKey(), "command=info", "UserID=5003")
            Assert.Contains("5003", answer)
            ' The info command sends only the UserID.
            Assert.Contains("<UserLicenceInfoLANLAVIK><UserID>5003</UserID></UserLicenceInfoLANLAVIK>", s.Log)
        End Using
    End Sub

    <Fact>
    Public Sub ServiceNotReachedWritesTheProblem()
        ' FreePort gives a port where nothing listens, so the call fails.
        Dim answer As String = Call002("http://127.0.0.1:" & FreePort(), TodayKey(), "command=info", "UserID=5003")
        Assert.StartsWith("Problem beim Aufrufen des Web-Dienstes" & vbCrLf, answer)
        ' The heading line and its CRLF are 40 characters, so a length above 41 means at least two
        ' characters of detail follow it.
        Assert.True(answer.Length > 41)
    End Sub

    <Fact>
    Public Sub UnknownCommandIsNamed()
        ' The answer is exactly this, with no service call, for any command other than subscribe,
        ' unsubscribe and info.
        Assert.Equal("Unbekannter Befehl (renew)", Call002("http://127.0.0.1:" & FreePort(), TodayKey(), "command=renew", "UserID=5003"))
    End Sub

    <Fact>
    Public Sub WrongKeyOrArgumentCountWritesNothing()
        Dim wrong As Char() = TodayKey().ToCharArray()
        ' Changes the key's character at index 16 to the next digit, with 9 wrapping to 0.
        wrong(16) = CStr((Val(wrong(16)) + 1) Mod 10)(0)
        ' A wrong key, a key missing its first character, and the right key with an extra third
        ' argument.
        For Each args As String In {New String(wrong), TodayKey().Substring(1), TodayKey() & " x"}
            ' "vorher" still being there after the run shows that nothing was written.
            File.WriteAllText(result, "vorher")
            Assert.Equal("vorher", Call002("http://127.0.0.1:" & FreePort(), args, "command=info", "UserID=5003"))
        Next
    End Sub

End Class

''' <summary>002's window (started with 1 2 3 4 5 6 7) in an application domain of its own, whose
''' configuration is a copy of BauSLLicense.exe.config pointed at the stand-in.</summary>
Public Class P002WindowTests

    ''' <summary>
    ''' As a MarshalByRefObject, this class runs in the new domain, and the test calls it through a
    ''' proxy.
    ''' </summary>
    Public Class InDomain
        Inherits MarshalByRefObject
        Public Function Press(ByVal button As String) As String()
            ' Builds Form1 in that domain and gives the messages that pressing the button
            ' produced, as an array.
            Return PressButton(Function() New BauSLLicense.Form1(), Nothing, button).ToArray()
        End Function
    End Class

    <Fact>
    Public Sub ButtonsReachTheService()
        Using s As New Services()
            Dim setup As New AppDomainSetup With {
                .ApplicationBase = AppContext.BaseDirectory,
                .ConfigurationFile = CopyProgram("002_BauSLLicense", "BauSLLicense.exe", s.Url) & ".config"}
            Dim domain As AppDomain = AppDomain.CreateDomain("002", Nothing, setup)
            Try
                ' Creates the object by assembly and type name inside the domain and unwraps it to
                ' a proxy.
                Dim w As InDomain = CType(domain.CreateInstanceAndUnwrap(GetType(InDomain).Assembly.FullName, GetType(InDomain).FullName), InDomain)
                Dim m As String() = w.Press("btnLicenseNew")
                Assert.Single(m)
                Assert.StartsWith("Antwort = " & vbCrLf, m(0))
                Assert.Contains("5000", m(0))
                Assert.Contains("<UserLicenceSubscribe><UserID>5000</UserID><UserPassword>PASSWORD_PLACEHOLDER</UserPassword><UserName>DemoBauSLSL</UserName><AppGUID>APP-GUID-PLACEHOLDER</AppGUID>", s.Log)
                m = w.Press("btnLicenseEnd")
                Assert.StartsWith("Antwort = " & vbCrLf, m(0))
                Assert.Contains("<UserLicenceUnsubscribe><UserID>5000</UserID>", s.Log)
            Finally
                ' Unloads the domain even when an assert fails, before the service is disposed at
                ' End Using.
                AppDomain.Unload(domain)
            End Try
        End Using
    End Sub

End Class
