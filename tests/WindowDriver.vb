Imports System.IO
Imports System.Reflection
Imports System.Threading

''' <summary>Opens a program's window in this process and presses its buttons as a user does.
''' Message boxes the program shows (MsgBox would wait forever under Xvfb) are read and closed.</summary>
Public Module WindowDriver

    ''' <summary>The registry of the programs run in this process. Mono reads MONO_REGISTRY_PATH once,
    ''' at the first registry access, so the whole test process shares this folder.</summary>
    Public ReadOnly Property InProcessRegistry As String
        Get
            Dim d As String = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
            If String.IsNullOrEmpty(d) Then
                d = NewFolder()
                Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", d)
            End If
            Return d
        End Get
    End Property

    ''' <summary>Sets the values of an HKLM key for this process (replacing its others) and writes them to
    ''' disk for the programs it starts. Mono caches keys it has read, so this goes through its registry.</summary>
    Public Sub SetInProcessRegistry(ByVal key As String, ByVal ParamArray nameValues() As String)
        If InProcessRegistry Is Nothing Then Return
        Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(key)
            For Each n As String In k.GetValueNames()
                k.DeleteValue(n)
            Next
            For i As Integer = 0 To nameValues.Length - 1 Step 2
                k.SetValue(nameValues(i), nameValues(i + 1))
            Next
            k.Flush()
        End Using
        ' Also where the programs started from here read it, should Mono have fixed its store earlier.
        SetRegistry(InProcessRegistry, key, nameValues)
    End Sub

    ''' <summary>Shows the form made by newForm, runs fill on it, presses the named button (if any), then runs after on it.
    ''' Gives the texts of the message boxes shown meanwhile (also those of Load).</summary>
    Public Function PressButton(ByVal newForm As Func(Of Form), ByVal fill As Action(Of Form), ByVal button As String,
                                Optional ByVal after As Action(Of Form) = Nothing) As List(Of String)
        Dim messages As New List(Of String)
        Dim failure As Exception = Nothing
        Dim t As New Thread(
            Sub()
                Try
                    ' The user as the programs' start (AuthenticationMode.Windows) sets it for My.User.
                    Thread.CurrentPrincipal = New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent())
                    Dim closer As New System.Windows.Forms.Timer With {.Interval = 200}
                    AddHandler closer.Tick, Sub() CloseMessageBoxes(messages)
                    closer.Start()
                    Using f As Form = newForm()
                        f.Show()
                        Application.DoEvents()
                        If fill IsNot Nothing Then fill(f)
                        If button IsNot Nothing AndAlso Not f.IsDisposed AndAlso f.Visible Then
                            CType(f.Controls.Find(button, True)(0), Button).PerformClick()
                            Application.DoEvents()
                        End If
                        If after IsNot Nothing Then after(f)
                    End Using
                    closer.Stop()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        If Not t.Join(120000) Then Throw New TimeoutException("window: " & String.Join(" | ", messages))
        If failure IsNot Nothing Then Throw New Exception("window", failure)
        Return messages
    End Function

    ''' <summary>Reads and closes the message boxes open in this application domain.</summary>
    Friend Sub CloseMessageBoxes(ByVal messages As List(Of String))
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f.GetType().Name = "MessageBoxForm" Then
                messages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                f.Close()
            End If
        Next
    End Sub

End Module
