''' <summary>
''' Windows form that collects settings for the BauCtxAct.exe program lying beside this application
''' and launches it, either once right away or daily at a chosen time while the form stays open. On
''' load, p_LANLAVIKOrdner finds the data folder through the registry, and the form closes if none
''' is usable. Both start buttons first run p_ParameterLesen, which validates the inputs and stores
''' the full command line in mProgWithPar; p_StartProg then runs that line. Scheduled mode keeps the
''' chosen time of day and the next due moment in fields that Timer1_Tick checks once a minute.
''' </summary>
Public Class frmMain

    Private mProgWithPar As String
    Private mAktualisierungsUhrzeit As TimeSpan
    Private mAktualisierungNächste As DateTime


    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim LANLAVIKOrdner = p_LANLAVIKOrdner()
        If String.IsNullOrEmpty(LANLAVIKOrdner) Then
            Dim meldung As String
            ' Nothing means the registry value was missing or could not be read, while an empty
            ' string means it was found but the folder holds no license file, so each case gets
            ' its own message.
            If LANLAVIKOrdner Is Nothing Then
                meldung = "Das Programm 'Valdalor Bau' ist möglicherweise nicht registriert."
            Else
                meldung = "Das Lizenz des LANLAVIK-Online ist möglicherweise nicht registriert."
            End If
            MsgBox(meldung, MsgBoxStyle.Critical, Nothing) 'exit

            Me.Close() : Exit Sub
        End If

        tbxLANLAVIKOrdner.Text = LANLAVIKOrdner
        ' Focus goes to the immediate start, so pressing Enter launches at once.
        Me.ActiveControl = btnStartSofort

    End Sub

#Region "Multiinstance-Prog beenden"

    Private Sub btnBeenden_Click(sender As Object, e As EventArgs) Handles btnBeenden.Click
        Me.Close()
    End Sub

#End Region

#Region "LANLAVIK-Ordner ermitteln"

    ''' <summary>
    ''' Returns the Catalogs registry path plus "LANLAVIK" only when CRBlic_csd.cl1 exists there, ""
    ''' when the value exists but the file does not, and Nothing on a missing value or any
    ''' exception.
    ''' </summary>
    Private Function p_LANLAVIKOrdner() As String
        Try 'Registry
            With My.Computer.Registry
                Dim ValdalorCatalogs As Object = .GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Valdalor\Bau\7", "Catalogs", Nothing)
                If ValdalorCatalogs IsNot Nothing Then
                    Dim LANLAVIKOrdner = IO.Path.Combine(CStr(ValdalorCatalogs), "LANLAVIK")
                    If IO.File.Exists(IO.Path.Combine(LANLAVIKOrdner, "CRBlic_csd.cl1")) Then Return LANLAVIKOrdner
                    Return ""
                End If
            End With
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

#End Region

#Region "Alle/Kapitel"

    Private Sub rbtnAlle_CheckedChanged(sender As Object, e As EventArgs) Handles rbtnAlle.CheckedChanged
        p_AlleOderKapitel()
    End Sub

    Private Sub rbtnKapitel_CheckedChanged(sender As Object, e As EventArgs) Handles rbtnKapitel.CheckedChanged
        p_AlleOderKapitel()
    End Sub

    ''' <summary>
    ''' With "all" checked the four chapter boxes become read-only, and p_ParameterLesen then
    ''' neither reads nor validates them.
    ''' </summary>
    Private Sub p_AlleOderKapitel()
        Dim keineKapitel = rbtnAlle.Checked
        tbxKapitelVersionsjahr.ReadOnly = keineKapitel
        tbxKapitelSprache.ReadOnly = keineKapitel
        tbxKapitelNummer.ReadOnly = keineKapitel
        tbxKapitelStand.ReadOnly = keineKapitel
    End Sub

#End Region

#Region "Parameter"

    Private Sub btnStartSofort_Click(sender As Object, e As EventArgs) Handles btnStartSofort.Click
        If Not p_ParameterLesen(True) Then Exit Sub

        p_StartProg()

        ' The form closes after the launch; if the launch failed, p_StartProg has already shown
        ' the error and closed it.
        Me.Close() : Exit Sub

    End Sub

    Private Sub p_StartProg()
        Try
            ' Shell throws if the executable cannot be started, for example when BauCtxAct.exe is
            ' absent, and the Catch reports it.
            Shell(mProgWithPar, AppWinStyle.MinimizedNoFocus)
        Catch ex As Exception
            MsgBox("Fehler beim Programmstart." & vbCrLf & ex.Message, MsgBoxStyle.Critical, Nothing)
            Me.Close()

        End Try
    End Sub

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        If Not p_ParameterLesen(False) Then Exit Sub

        ' Every control is disabled so the settings cannot change while the schedule runs; only
        ' the Beenden button is re-enabled and moved into the place of the hidden immediate-start
        ' button.
        For Each ctrl As Control In Me.Controls
            ctrl.Enabled = False
        Next
        btnStartSofort.Visible = False
        btnBeenden.Location = btnStartSofort.Location
        btnBeenden.Size = btnStartSofort.Size
        btnBeenden.Visible = True : btnBeenden.Enabled = True

        ' For a time of 06:00, a start at 05:50 schedules today 06:00, while a start at 05:59 is
        ' past 05:58, so the run moves to tomorrow 06:00.
        mAktualisierungNächste = Now.Date.Add(mAktualisierungsUhrzeit)
        If Now > mAktualisierungNächste.AddMinutes(-2) Then mAktualisierungNächste = mAktualisierungNächste.AddDays(1)

        ' A one-minute tick means the launch happens at most about a minute after the due time.
        Timer1.Interval = 60 * 1000
        Timer1.Start()

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If Now >= mAktualisierungNächste Then
            ' The next run moves on by whole days until it lies ahead before launching, so each day
            ' starts the program once, also after the machine slept for several days.
            ' If the launch fails, p_StartProg shows why and closes the form, which ends the schedule.
            Do
                mAktualisierungNächste = mAktualisierungNächste.AddDays(1)
            Loop Until mAktualisierungNächste > Now
            p_StartProg()
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when every check passes and mProgWithPar is set; any failed conversion,
    ''' such as CInt on "abc" or CDate on an empty box, lands in the Catch and also returns False.
    ''' </summary>
    Private Function p_ParameterLesen(SofortAusführen As Boolean) As Boolean
        Try
            Dim Versionsjahr As Integer
            Dim Sprache As String = Nothing
            Dim Kapitel As Integer
            Dim Stand As Integer

            Dim alleKapitel As Boolean
            'Prüfung durchführen
            With Me
                'LANLAVIK Ordner
                Dim OrdnerLANLAVIK = .tbxLANLAVIKOrdner.Text.Trim
                If Not IO.File.Exists(IO.Path.Combine(OrdnerLANLAVIK, "CRBlic_csd.cl1")) Then
                    MsgBox("Der Ordner der LANLAVIK-Daten hat keine NPK-Lizenzen.")
                    Return False
                End If

                'Kapitel
                alleKapitel = .rbtnAlle.Checked
                ' Year, language, chapter and revision are checked only when a single chapter is
                ' chosen, each against its own range.
                If alleKapitel = False Then

                    'Versionsjahr
                    Versionsjahr = CInt(.tbxKapitelVersionsjahr.Text)
                    If Versionsjahr < 1989 Or Versionsjahr > 2088 Then
                        MsgBox("Ungültiges Versionsjahr (1989..2088)")
                        Return False
                    End If

                    'Sprache
                    Sprache = .tbxKapitelSprache.Text.Trim.ToLower
                    If Sprache <> "de" And Sprache <> "fr" And Sprache <> "it" Then
                        MsgBox("Ungültiger Sprachcode (de/fr/it)")
                        Return False
                    End If

                    'Kapitelnummer
                    Kapitel = CInt(.tbxKapitelNummer.Text)
                    If Kapitel < 100 Or Kapitel > 799 Then
                        MsgBox("Ungültige Kapitelnummer (100..799)")
                        Return False
                    End If

                    Stand = CInt(.tbxKapitelStand.Text)
                    If Stand < 0 Or Stand > 99 Then
                        MsgBox("Ungültiger Stand (0..99)")
                        Return False
                    End If
                End If

                'GültigkeitsDauer PRD/ECO/REV
                Dim prd As Double = CDbl(.tbxPRDValid.Text)
                If prd < 0 Or prd > 365 Then
                    MsgBox("Ungültige Gültigkeitsdauer PRD (0..365)")
                    Return False
                End If
                Dim eco As Double = CDbl(.tbxECOValid.Text)
                If eco < 0 Or eco > 365 Then
                    MsgBox("Ungültige Gültigkeitsdauer ECO (0..365)")
                    Return False
                End If
                Dim rev As Double = CDbl(.tbxREVValid.Text)
                If rev < 0 Or rev > 365 Then
                    MsgBox("Ungültige Gültigkeitsdauer REV (0..365)")
                    Return False
                End If

                ' Only a value of exactly 1 is changed, so 1 becomes 0.98 while 0, 2 or 1.5 stay
                ' as entered.
                If prd = 1 Then prd = 0.98
                If eco = 1 Then eco = 0.98
                If rev = 1 Then rev = 0.98

                'Aktualisierungs-Uhrzeit
                If SofortAusführen = False Then
                    ' The time box is parsed only for scheduled mode, so an immediate start works
                    ' even when it is empty; "06:30" yields a TimeOfDay of 06:30.
                    mAktualisierungsUhrzeit = CDate(.tbxUhrzeit.Text).TimeOfDay
                End If

                'Programm
                Dim prog As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "BauCtxAct.exe")

                'Prog mit Parameter
                Dim KapitelSel As String = "all"
                If alleKapitel = False Then
                    ' The four chapter values are joined with semicolons, for example 2020, "de",
                    ' 241 and 5 give "2020;de;241;5".
                    KapitelSel = String.Format("{0};{1};{2};{3}", Versionsjahr, Sprache, Kapitel, Stand)
                End If
                Dim validitySel As String = String.Format("{0};{1};{2}", prd, eco, rev)

                ' The result looks like "…\BauCtxAct.exe" Dir="…\LANLAVIK" NPK="2020;de;241;5"
                ' V="7;0.98;0.98".
                mProgWithPar = String.Format("""{0}"" Dir=""{1}"" NPK=""{2}"" V=""{3}""", prog, OrdnerLANLAVIK, KapitelSel, validitySel)

            End With

            Return True

        Catch ex As Exception
            MsgBox("Fehler bei den Parameter." & vbCrLf & ex.Message)
            Return False

        End Try
    End Function

#End Region

End Class
