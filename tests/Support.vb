Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

' The programs under test share Mono, Xvfb and the stand-in server: one test at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Runs the suite's built programs as their users start them, under Mono.</summary>
Public Module Support

    ''' <summary>The repository's root folder (the one holding BauSuite.sln).</summary>
    Public ReadOnly Property RepoRoot As String
        Get
            Dim d As String = AppContext.BaseDirectory
            Do Until File.Exists(Path.Combine(d, "BauSuite.sln"))
                d = Path.GetDirectoryName(d.TrimEnd(Path.DirectorySeparatorChar))
            Loop
            Return d
        End Get
    End Property

    ''' <summary>A built program, e.g. Exe("002_BauSLLicense", "BauSLLicense.exe"), in the configuration of the tests.</summary>
    Public Function Exe(ByVal part As String, ByVal name As String) As String
        Dim configuration As String = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name
        Dim folder As String = If(part.StartsWith("stubs"), part, Path.Combine(part, "src"))
        Return Path.Combine(RepoRoot, folder, "bin", configuration, "net48", name)
    End Function

    ''' <summary>A copy of a built program's folder whose .config points the stand-in address
    ''' http://127.0.0.1:8733 at the given one; gives the copied program's path.</summary>
    Public Function CopyProgram(ByVal part As String, ByVal name As String, ByVal standInUrl As String) As String
        Dim source As String = Path.GetDirectoryName(Exe(part, name))
        Dim target As String = NewFolder()
        For Each f As String In Directory.GetFiles(source)
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
        For Each f As String In Directory.GetFiles(target, "*.config")
            File.WriteAllText(f, File.ReadAllText(f).Replace("http://127.0.0.1:8733", standInUrl))
        Next
        Return Path.Combine(target, name)
    End Function

    ''' <summary>A new empty folder of the test's own.</summary>
    Public Function NewFolder() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "bausuite-" & Guid.NewGuid().ToString("N").Substring(0, 12))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Today's 30-character key, built as the calling program does (positions 5, 17 and 26).</summary>
    Public Function TodayKey() As String
        Dim s As String = Today.ToString("s")
        Dim k As Char() = New String("0"c, 30).ToCharArray()
        k(4) = s(6) : k(16) = s(3) : k(25) = s(9)
        Return New String(k)
    End Function

    ''' <summary>Writes a parameter file with CRLF lines and gives its path.</summary>
    Public Function ParamFile(ByVal folder As String, ByVal ParamArray lines() As String) As String
        Dim f As String = Path.Combine(folder, "param.txt")
        File.WriteAllText(f, String.Join(vbCrLf, lines) & vbCrLf)
        Return f
    End Function

    ''' <summary>Writes registry values for Mono's registry under registryFolder (MONO_REGISTRY_PATH).</summary>
    Public Sub SetRegistry(ByVal registryFolder As String, ByVal key As String, ByVal ParamArray nameValues() As String)
        Dim d As String = Path.Combine(registryFolder, "LocalMachine", key.ToLowerInvariant().Replace("\", "/"))
        Directory.CreateDirectory(d)
        Dim x As New XElement("values")
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            x.Add(New XElement("value", New XAttribute("name", nameValues(i)), New XAttribute("type", "string"), nameValues(i + 1)))
        Next
        x.Save(Path.Combine(d, "values.xml"))
    End Sub

    Public Class Result
        Public ExitCode As Integer
        Public Output As String
    End Class

    ''' <summary>Runs mono program args (xvfb-run -a where a display is needed) and waits for it.</summary>
    Public Function Run(ByVal program As String, ByVal args As String, Optional ByVal env As Dictionary(Of String, String) = Nothing,
                        Optional ByVal display As Boolean = False, Optional ByVal timeoutMs As Integer = 60000) As Result
        Dim psi As New ProcessStartInfo(If(display, "xvfb-run", "mono"), If(display, "-a mono ", "") & """" & program & """ " & args)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.WorkingDirectory = Path.GetDirectoryName(program)
        If env IsNot Nothing Then
            For Each kv In env
                psi.EnvironmentVariables(kv.Key) = kv.Value
            Next
        End If
        Dim output As New StringBuilder()
        Using p As Process = Process.Start(psi)
            AddHandler p.OutputDataReceived, Sub(s, e) SyncLockAppend(output, e.Data)
            AddHandler p.ErrorDataReceived, Sub(s, e) SyncLockAppend(output, e.Data)
            p.BeginOutputReadLine()
            p.BeginErrorReadLine()
            If Not p.WaitForExit(timeoutMs) Then
                p.Kill()
                Throw New TimeoutException(program & " " & args & vbLf & output.ToString())
            End If
            p.WaitForExit()
            Return New Result With {.ExitCode = p.ExitCode, .Output = output.ToString()}
        End Using
    End Function

    Private Sub SyncLockAppend(ByVal sb As StringBuilder, ByVal line As String)
        If line Is Nothing Then Return
        SyncLock sb
            sb.AppendLine(line)
        End SyncLock
    End Sub

    ''' <summary>A free TCP port on 127.0.0.1.</summary>
    Public Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>The stand-in server (stubs/Services) running on 127.0.0.1; Log holds what it printed.</summary>
    Public Class Services
        Implements IDisposable
        Public ReadOnly Port As Integer = FreePort()
        Private ReadOnly p As Process
        Private ReadOnly sb As New StringBuilder()

        Public Sub New(Optional ByVal dataFolder As String = "")
            Dim psi As New ProcessStartInfo("mono", """" & Exe("stubs/Services", "Services.exe") & """ " & Port & " """ & dataFolder & """")
            psi.UseShellExecute = False
            psi.RedirectStandardOutput = True
            p = Process.Start(psi)
            AddHandler p.OutputDataReceived, Sub(s, e) SyncLockAppend(sb, e.Data)
            p.BeginOutputReadLine()
            Dim until As Date = Now.AddSeconds(60)
            Do Until Log.Contains("listening") OrElse Now > until
                Threading.Thread.Sleep(100)
            Loop
        End Sub

        Public ReadOnly Property Url As String
            Get
                Return "http://127.0.0.1:" & Port
            End Get
        End Property

        Public ReadOnly Property Log As String
            Get
                SyncLock sb
                    Return sb.ToString()
                End SyncLock
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                p.Kill()
            Catch
            End Try
        End Sub
    End Class

End Module
