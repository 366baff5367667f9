' Runs as a Windows service that launches an external license manager executable in silent mode on
' start and ends it on stop or system shutdown. On start it reads three values from a machine-wide
' registry key and checks that the executable and a license file named after the user code exist.
' It then deletes a companion file and starts the process. The single Process field is the only
' shared state: start does nothing while it is set, and stop clears it. Every exception is
' swallowed, so any failed check simply leaves no process running.
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.IO
Imports Microsoft.Win32

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class BauLM_Svc
    Inherits ServiceBase

    Private components As IContainer

    ''' <summary>
    ''' Set only by a successful start and cleared by stop, this handle keeps a second start from
    ''' launching another copy.
    ''' </summary>
    Private processBauLM As Process

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso (components IsNot Nothing) Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        ' ServiceBase.Run hands this single instance to the service control manager and blocks
        ' until the service ends.
        Dim ServicesToRun() As ServiceBase = New ServiceBase() {New BauLM_Svc()}
        ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.CanShutdown = True
        Me.ServiceName = "BauLM_Svc"
    End Sub

    '
    ' Dienst starten
    ' Wenn der Dienst gestartet oder das System neu hochgefahren wird
    '
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Start the service.
        Lizenzverwaltung_Starten()
    End Sub

    '
    ' Dienst stoppen
    '
    Protected Overrides Sub OnStop()
        ' Stop the service.
        Lizenzverwaltung_Beenden()
    End Sub

    '
    ' Beenden
    '
    Protected Overrides Sub OnShutdown()
        ' Because InitializeComponent sets CanShutdown, this runs at system shutdown and ends the
        ' process the same way as a normal stop.
        Lizenzverwaltung_Beenden()
    End Sub

    '
    ' Start Lizenzverwaltung
    '
    Private Sub Lizenzverwaltung_Starten()

        Try
            If processBauLM IsNot Nothing Then
                Return
            End If

            Dim PathProgram As String = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Valdalor\Bau\6", "Program", Nothing)
            Dim PathDocuments As String = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Valdalor\Bau\6", "Documents", Nothing)
            Dim UserCode As String = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Valdalor\Bau\6", "Usercode", Nothing)
            ' Any missing registry value ends the start quietly with processBauLM still Nothing,
            ' so a later start tries again.
            If String.IsNullOrEmpty(PathProgram) Then
                Return
            End If
            If String.IsNullOrEmpty(PathDocuments) Then
                Return
            End If
            If String.IsNullOrEmpty(UserCode) Then
                Return
            End If

            Dim FileBauLM As String = Path.Combine(PathProgram, "BauLM.exe")
            If Not File.Exists(FileBauLM) Then
                Return
            End If

            ' Example: a user code of " K7 " gives BauPK7.ppf under Documents\LM; Trim keeps stray
            ' spaces out of the file name.
            Dim FileProgramLicense As String = "BauP" + UserCode.Trim + ".ppf"
            Dim PathProgramLicense As String = Path.Combine(Path.Combine(PathDocuments, "LM"), FileProgramLicense)
            If Not File.Exists(PathProgramLicense) Then
                Return
            End If

            Dim FileLicenseCode As String = "BauP" + UserCode.Trim + ".LMF"
            Dim PathLicenseCode As String = Path.Combine(Path.Combine(PathDocuments, "LM"), FileLicenseCode)
            ' Any .LMF file with the same base name, such as one left by an earlier run, is
            ' removed before the manager starts.
            If File.Exists(PathLicenseCode) Then
                File.Delete(PathLicenseCode)
            End If

            ' start license manager
            processBauLM = Process.Start(FileBauLM, "/silent")

        Catch ex As Exception

        End Try

    End Sub

    '
    ' Beenden Lizensverwaltung
    '
    Private Sub Lizenzverwaltung_Beenden()

        Try
            If processBauLM Is Nothing Then
                Return
            End If
            If Not processBauLM.HasExited Then
                ' CloseMainWindow returns False when there is no main window or the close message
                ' cannot be sent, and only then is the process killed; a True result does not wait
                ' for it to exit.
                If Not processBauLM.CloseMainWindow Then
                    processBauLM.Kill()
                End If
            End If
            ' Close releases the handle without ending the process, and clearing the field lets
            ' the next OnStart launch it again.
            processBauLM.Close()
            processBauLM = Nothing
        Catch ex As Exception

        End Try

    End Sub

End Class
