Imports System.IO
Imports Xunit

''' <summary>004 BauLM_Svc under mono-service: start runs BauLM.exe (stand-in) /silent when the registry
''' values of HKLM\SOFTWARE\Valdalor\Bau\6 and the files are in place; stop ends it.</summary>
Public Class P004Tests

    Private ReadOnly reg As String = NewFolder()
    Private ReadOnly prog As String = NewFolder()
    Private ReadOnly docs As String = NewFolder()

    Public Sub New()
        File.Copy(Exe("stubs/BauLM", "BauLM.exe"), Path.Combine(prog, "BauLM.exe"))
        File.Copy(Exe("004_BauLMSvc", "BauLM_Svc.exe"), Path.Combine(prog, "BauLM_Svc.exe"))
        Directory.CreateDirectory(Path.Combine(docs, "LM"))
        File.WriteAllText(Path.Combine(docs, "LM", "BauP42.ppf"), "")
        ' The .LMF file is what both tests check: a start that does its work removes it, and a
        ' start that finds nothing to do leaves it.
        File.WriteAllText(Path.Combine(docs, "LM", "BauP42.LMF"), "alt")
        ' The Usercode value is padded with spaces, yet the first test expects the BauP42 files to
        ' be acted on, so the padded value still selects them.
        SetRegistry(reg, "SOFTWARE\Valdalor\Bau\6", "Program", prog, "Documents", docs, "Usercode", " 42 ")
    End Sub

    ''' <summary>Starts the service as the README does; gives mono-service's process once its lock is written.</summary>
    Private Function StartService() As Integer
        Dim lock As String = Path.Combine(reg, "lock")
        Dim psi As New ProcessStartInfo("mono-service", String.Format("-l:""{0}"" -d:""{1}"" -n:BauLM_Svc ""{1}/BauLM_Svc.exe""", lock, prog))
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = reg
        ' This waits up to 30 seconds for the launched process to exit; the service's own process
        ' id is read from the lock file below instead.
        Process.Start(psi).WaitForExit(30000)
        Dim until As Date = Now.AddSeconds(30)
        ' AndAlso binds tighter than OrElse, so the loop ends when the lock holds non-blank text
        ' or after 30 seconds; after a timeout, the read or CInt below throws and the test fails.
        Do Until File.Exists(lock) AndAlso File.ReadAllText(lock).Trim() <> "" OrElse Now > until
            Threading.Thread.Sleep(200)
        Loop
        Return CInt(File.ReadAllText(lock).Trim())
    End Function

    Private Sub StopService(ByVal service As Integer)
        Process.Start("kill", service.ToString()).WaitForExit()
        Assert.True(Ended(service))
    End Sub

    ''' <summary>Waits for the line (time, process id, arguments) that the BauLM.exe stand-in in prog logs at its start.</summary>
    Friend Shared Function BauLMStarted(ByVal prog As String) As String()
        Dim log As String = Path.Combine(prog, "BauLM.log")
        Dim until As Date = Now.AddSeconds(30)
        Do Until File.Exists(log) OrElse Now > until
            Threading.Thread.Sleep(200)
        Loop
        Return File.ReadAllText(log).Trim().Split(" "c)
    End Function

    ''' <summary>Waits until the process has ended (Mono cannot wait for processes it did not start).</summary>
    Friend Shared Function Ended(ByVal pid As Integer) As Boolean
        Dim until As Date = Now.AddSeconds(20)
        Do
            Dim stat As String = "/proc/" & pid & "/stat"
            If Not File.Exists(stat) Then Return True
            Try
                ' In /proc/<pid>/stat the state letter follows the last closing parenthesis of the
                ' command name, so splitting on ")" and taking the last piece still works for
                ' names that contain parentheses; Z is a zombie, which counts as ended.
                If File.ReadAllText(stat).Split(")"c).Last().Trim().StartsWith("Z") Then Return True
            Catch ex As IOException
                ' The entry can vanish between the existence check and the read, and that also
                ' means the process is gone.
                Return True
            End Try
            Threading.Thread.Sleep(200)
        Loop Until Now > until
        Return False
    End Function

    <Fact>
    Public Sub StartRunsBauLMSilentAndStopEndsIt()
        Dim service As Integer = StartService()
        Dim started As String() = BauLMStarted(prog)
        Assert.Equal("/silent", started(2))
        Assert.False(File.Exists(Path.Combine(docs, "LM", "BauP42.LMF")))
        StopService(service)
        ' started holds the time, the process id and the first argument, so index 1 is BauLM.exe's
        ' process id; stopping the service must have ended it too.
        Assert.True(Ended(CInt(started(1))))
    End Sub

    <Fact>
    Public Sub MissingValueOrFileStartsNothing()
        SetRegistry(reg, "SOFTWARE\Valdalor\Bau\6", "Program", prog, "Documents", docs)
        Dim service As Integer = StartService()
        ' No file appears that could be waited for, so a fixed five-second pause gives the service
        ' time to act before it is stopped.
        Threading.Thread.Sleep(5000)
        StopService(service)
        ' Usercode 43 does not match the BauP42 files, which is the second way a start finds
        ' nothing to do.
        SetRegistry(reg, "SOFTWARE\Valdalor\Bau\6", "Program", prog, "Documents", docs, "Usercode", "43")
        service = StartService()
        Threading.Thread.Sleep(5000)
        StopService(service)
        Assert.False(File.Exists(Path.Combine(prog, "BauLM.log")))
        Assert.True(File.Exists(Path.Combine(docs, "LM", "BauP42.LMF")))
    End Sub

End Class
