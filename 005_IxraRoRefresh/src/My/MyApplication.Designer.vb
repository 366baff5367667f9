Namespace My

    Partial Friend Class MyApplication

        Public ProgramWithDialogue As Boolean = False

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = True
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            If My.Application.CommandLineArgs.Count <> 7 Then
                e.Cancel = True
            Else
                For i As Integer = 0 To 6
                    If Val(My.Application.CommandLineArgs(i)) <> i + 1 Then
                        e.Cancel = True
                        Exit For
                    End If
                Next
            End If

            If e.Cancel Then
                ProgramWithDialogue = False
                Dim x As Global.IxraRoRefresh.ConsoleApplication = New Global.IxraRoRefresh.ConsoleApplication
                x.Main()
            Else
                ProgramWithDialogue = True
            End If

        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.IxraRoRefresh.Form1
        End Sub

    End Class

End Namespace
