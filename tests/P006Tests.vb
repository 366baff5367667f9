Imports System.IO
Imports Xunit

''' <summary>006 BauLMSvcinstall: its buttons check the registration of Valdalor Bau (IstBauRegistriert)
''' and install/remove the service of 004 through SC (the stand-in stubs/SC on PATH).</summary>
Public Class P006Tests

    Private Const Key6 As String = "SOFTWARE\Valdalor\Bau\6"
    Private Const Installed As String = "Der Windows-Dienst für das Lizenzverwaltungsprogramm von 'Valdalor Bau' ist angemeldet."
    Private Const Removed As String = "Der Windows-Dienst für das Lizenzverwaltungsprogramm von 'Valdalor Bau' ist abgemeldet."
    Private Const NotRegistered As String = "Das Programm 'Valdalor Bau' ist nicht registriert."

    Private ReadOnly prog As String = NewFolder()
    Private ReadOnly docs As String = NewFolder()
    Private ReadOnly scState As String = NewFolder()

    ''' <summary>A registered Valdalor Bau: BauLM.exe (stand-in) and BauLM_Svc.exe in prog, the .ppf in docs/LM.</summary>
    Public Sub New()
        File.Copy(Exe("stubs/BauLM", "BauLM.exe"), Path.Combine(prog, "BauLM.exe"))
        File.Copy(Exe("004_BauLMSvc", "BauLM_Svc.exe"), Path.Combine(prog, "BauLM_Svc.exe"))
        Directory.CreateDirectory(Path.Combine(docs, "LM"))
        File.WriteAllText(Path.Combine(docs, "LM", "BauP77.ppf"), "")
        ' These values go into the in-process registry because the form runs inside the test
        ' process; the padded Usercode still matches BauP77.ppf, as the install test shows.
        SetInProcessRegistry(Key6, "Program", prog, "Documents", docs, "Usercode", " 77 ")
        Dim sc As String = Path.Combine(RepoRoot, "stubs", "SC")
        ' xUnit builds a new instance for each test, so the prefix check keeps PATH from gaining
        ' another copy of stubs/SC every time; the SC that the form starts is found there first.
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(sc) Then
            Environment.SetEnvironmentVariable("PATH", sc & ":" & Environment.GetEnvironmentVariable("PATH"))
        End If
        ' SC_STATE names the folder where SC records each service as a subfolder of files, and the
        ' asserts below read them back.
        Environment.SetEnvironmentVariable("SC_STATE", scState)
    End Sub

    Private Function Press(ByVal button As String) As List(Of String)
        Return PressButton(Function() New BauLM_Svc_install.Form1(), Nothing, button)
    End Function

    <Fact>
    Public Sub InstallStartsServiceAndUninstallEndsIt()
        Assert.Equal({Installed}, Press("btnInstallieren"))
        ' The record folder is named after the service and holds one file for each setting given
        ' to SC.
        Dim record As String = Path.Combine(scState, "BauLM_Svc")
        Assert.Equal(Path.Combine(prog, "BauLM_Svc.exe"), File.ReadAllText(Path.Combine(record, "binpath")))
        Assert.Equal("Valdalor Bau Lizenzmanager", File.ReadAllText(Path.Combine(record, "DisplayName")))
        Assert.StartsWith("Dieser Dienst startet", File.ReadAllText(Path.Combine(record, "description")))
        ' Installing also starts the service, so BauLM.exe's start line appears without this test
        ' starting mono-service.
        Dim started As String() = P004Tests.BauLMStarted(prog)
        Assert.Equal("/silent", started(2))

        Assert.Equal({Removed}, Press("btnDeinstallieren"))
        ' Removing the service must end the BauLM.exe process that it started and delete the
        ' service's record.
        Assert.True(P004Tests.Ended(CInt(started(1))))
        Assert.False(Directory.Exists(record))
    End Sub

    <Fact>
    Public Sub InstallWithoutRegistrationShowsMessageAndRunsNothing()
        ' One part of the registration missing at a time: a registry value, the .ppf, BauLM_Svc.exe.
        SetInProcessRegistry(Key6, "Program", prog, "Documents", docs)
        Assert.Equal({NotRegistered}, Press("btnInstallieren"))
        ' Usercode 78 points at BauP78.ppf, which does not exist; only BauP77.ppf is in docs/LM.
        SetInProcessRegistry(Key6, "Program", prog, "Documents", docs, "Usercode", "78")
        Assert.Equal({NotRegistered}, Press("btnInstallieren"))
        SetInProcessRegistry(Key6, "Program", prog, "Documents", docs, "Usercode", "77")
        ' With the registry whole again, only the missing executable stands in the way of the
        ' install.
        File.Delete(Path.Combine(prog, "BauLM_Svc.exe"))
        Assert.Equal({NotRegistered}, Press("btnInstallieren"))
        ' No case reached SC, so no record was ever written.
        Assert.Empty(Directory.GetFileSystemEntries(scState))
    End Sub

End Class
