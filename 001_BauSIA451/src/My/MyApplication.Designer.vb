Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' True only on a developer's machine: a start without the parameter file then reads the
        ''' developer's own one (ConsoleApplication.p_Parameter).
        ''' </summary>
        Public ProgramTestMode As Boolean = False

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = True
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        ' One command-line argument (the parameter file) runs the console job and opens no window.
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            If My.Application.CommandLineArgs.Count = 1 Then
                e.Cancel = True
                Dim x As Global.BauSIA451.ConsoleApplication = New Global.BauSIA451.ConsoleApplication
                x.Main()
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.BauSIA451.fMain
        End Sub

    End Class

End Namespace
