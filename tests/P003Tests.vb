Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>003 BauCtxActualization's window: its start reads HKLM\SOFTWARE\Valdalor\Bau\7 Catalogs and
''' needs the licence list; its buttons check the parameters before 008 is started (that start is 008's test).</summary>
Public Class P003Tests

    Private Const Key7 As String = "SOFTWARE\Valdalor\Bau\7"
    ''' <summary>
    ''' Each test instance has its own catalogue folder, with LANLAVIK inside it.
    ''' </summary>
    Private ReadOnly catalogs As String = NewFolder()
    Private ReadOnly lanlavik As String = Path.Combine(catalogs, "LANLAVIK")

    Public Sub New()
        Directory.CreateDirectory(lanlavik)
        ' An empty licence list: the window's start needs the file to exist, whatever its content.
        File.WriteAllText(Path.Combine(lanlavik, "CRBlic_csd.cl1"), "")
        ' The Catalogs value points at the parent folder; the window itself adds LANLAVIK.
        SetInProcessRegistry(Key7, "Catalogs", catalogs)
    End Sub

    Private Shared Function C(ByVal f As Form, ByVal name As String) As Control
        Return f.Controls.Find(name, True)(0)
    End Function

    ''' <summary>Presses button after setting the chapter fields and the given name/value pairs.</summary>
    Private Function Press(ByVal button As String, ByVal after As Action(Of Form), ByVal ParamArray nameValues() As String) As List(Of String)
        Return PressButton(Function() New BauCtxActualization.frmMain(),
            Sub(f)
                CType(C(f, "rbtnKapitel"), RadioButton).Checked = True
                C(f, "tbxKapitelVersionsjahr").Text = "2020"
                ' The spaces and capitals are there to show that the language is trimmed and
                ' lowercased, since the command expects de.
                C(f, "tbxKapitelSprache").Text = " DE "
                C(f, "tbxKapitelNummer").Text = "241"
                C(f, "tbxKapitelStand").Text = "5"
                For i As Integer = 0 To nameValues.Length - 1 Step 2
                    ' These pairs are applied after the chapter defaults, so they override them.
                    ' For "rbtnAlle" the radio button is checked and the paired value is ignored.
                    If nameValues(i) = "rbtnAlle" Then CType(C(f, "rbtnAlle"), RadioButton).Checked = True Else C(f, nameValues(i)).Text = nameValues(i + 1)
                Next
            End Sub, button, after)
    End Function

    <Fact>
    Public Sub StartNeedsCatalogsValueAndLicenceList()
        Dim shown As String = Nothing
        ' No setup and no button: only the window's start runs. The after action reads the folder
        ' it derived.
        Assert.Empty(PressButton(Function() New BauCtxActualization.frmMain(), Nothing, Nothing, Sub(f) shown = C(f, "tbxLANLAVIKOrdner").Text))
        Assert.Equal(lanlavik, shown)
        ' Without the licence list, the start shows exactly one message.
        File.Delete(Path.Combine(lanlavik, "CRBlic_csd.cl1"))
        Assert.Equal({"Das Lizenz des LANLAVIK-Online ist möglicherweise nicht registriert."},
                     PressButton(Function() New BauCtxActualization.frmMain(), Nothing, Nothing))
        ' Given the key alone, the start now reports the program as possibly not registered, ahead
        ' of the licence check.
        SetInProcessRegistry(Key7)
        Assert.Equal({"Das Programm 'Valdalor Bau' ist möglicherweise nicht registriert."},
                     PressButton(Function() New BauCtxActualization.frmMain(), Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub ParameterChecksRefuseValuesOutOfRange()
        ' Each case gives a field, a refused value and the start of the expected message. The
        ' catalogue folder itself has no licence list. 365.5 is refused for being above 365, even
        ' though 2.5 is accepted. Values that do not parse give the general message, followed by a
        ' line break.
        Dim cases As String(,) = {
            {"tbxLANLAVIKOrdner", catalogs, "Der Ordner der LANLAVIK-Daten hat keine NPK-Lizenzen."},
            {"tbxKapitelVersionsjahr", "1988", "Ungültiges Versionsjahr (1989..2088)"},
            {"tbxKapitelSprache", "en", "Ungültiger Sprachcode (de/fr/it)"},
            {"tbxKapitelNummer", "800", "Ungültige Kapitelnummer (100..799)"},
            {"tbxKapitelStand", "100", "Ungültiger Stand (0..99)"},
            {"tbxPRDValid", "366", "Ungültige Gültigkeitsdauer PRD (0..365)"},
            {"tbxECOValid", "-1", "Ungültige Gültigkeitsdauer ECO (0..365)"},
            {"tbxREVValid", "365.5", "Ungültige Gültigkeitsdauer REV (0..365)"},
            {"tbxKapitelNummer", "abc", "Fehler bei den Parameter." & vbCrLf},
            {"tbxUhrzeit", "25:99", "Fehler bei den Parameter." & vbCrLf}}
        For i As Integer = 0 To cases.GetLength(0) - 1
            Dim scheduled As Boolean = True
            ' A visible btnStartSofort after the press means nothing was scheduled.
            Dim m = Press("btnStart", Sub(f) scheduled = Not C(f, "btnStartSofort").Visible, cases(i, 0), cases(i, 1))
            Assert.Single(m)
            Assert.StartsWith(cases(i, 2), m(0))
            Assert.False(scheduled, cases(i, 0))
        Next
    End Sub

    <Fact>
    Public Sub DailyStartTakesTheCheckedParameters()
        Dim at As Date = Now.AddHours(1)
        ' One hour ahead, cut to whole minutes to match the HH:mm field. After 23:00 this falls on
        ' tomorrow; for example, at 23:30 it gives 00:30 tomorrow.
        at = at.Date.AddHours(at.Hour).AddMinutes(at.Minute)
        Dim command As String = Nothing
        Dim after As Action(Of Form) =
            Sub(f)
                Assert.False(C(f, "btnStartSofort").Visible)
                Assert.True(C(f, "btnBeenden").Visible AndAlso C(f, "btnBeenden").Enabled)
                Assert.False(C(f, "btnStart").Enabled)
                ' The command line and the next run time are private fields, so they are read by
                ' reflection.
                command = CStr(f.GetType().GetField("mProgWithPar", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                ' The run is scheduled once a day at the chosen time: today if it is still ahead, else tomorrow.
                Assert.True(CType(f.GetType().GetProperty("Timer1", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), Timer).Enabled)
                Assert.Equal(If(at.Date > Today, Today.AddDays(1), Today).Add(at.TimeOfDay),
                             CDate(f.GetType().GetField("mAktualisierungNächste", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
            End Sub
        ' CStr(2.5) and String.Format below both use the current culture, so the decimal separator
        ' is the same on both sides. A PRD value of 1 shows up as 0.98, while 2.5 and 0 stay as
        ' given.
        Assert.Empty(Press("btnStart", after, "tbxUhrzeit", at.ToString("HH:mm"), "tbxPRDValid", "1", "tbxECOValid", CStr(2.5), "tbxREVValid", "0"))
        ' NPK is year, trimmed lowercase language, number and Stand, in that order.
        Assert.EndsWith(String.Format("BauCtxAct.exe"" Dir=""{0}"" NPK=""2020;de;241;5"" V=""{1};{2};0""", lanlavik, 0.98, 2.5), command)
        ' All chapters: the chapter fields are not read.
        Assert.Empty(Press("btnStart", after, "tbxUhrzeit", at.ToString("HH:mm"), "rbtnAlle", "", "tbxKapitelNummer", "abc"))
        ' Each press builds a new window, so the validity fields keep their defaults, and all
        ' three give 0.98.
        Assert.EndsWith(String.Format(" NPK=""all"" V=""{0};{0};{0}""", 0.98), command)
    End Sub

End Class
