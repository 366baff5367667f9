' Windows Forms form that builds a per-language working folder from the chosen language, version
' year, base folder and optional test code, then drives the LANLAVIKOnline object with it to
' register a customer, connect, read the licensing and download the NPK chapter directory. Each
' action button first reads LANLAVIKFolder_for_tests, which checks the input, creates the missing
' subfolders and returns Nothing after showing a message on any failure; the handler then exits.
' The handlers differ in order: registration and licensing set WorkstationID, LANLAVIKFolder and
' TempFolder on LANLAVIKOnline, while the chapter download passes the folder, language and year as
' arguments after connecting.
Imports System.IO

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Container for designer-created components.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents on these control fields is what lets the Handles clauses below attach the click
    ''' and change handlers.
    ''' </summary>
    Friend WithEvents NPKLizenzierung As System.Windows.Forms.Button
    Friend WithEvents NPKKapitelVerzeichnis As System.Windows.Forms.Button
    Friend WithEvents NPKKapitel As System.Windows.Forms.Button
    Friend WithEvents Anmelden As System.Windows.Forms.Button
    Friend WithEvents BKP As System.Windows.Forms.Button
    Friend WithEvents EKG As System.Windows.Forms.Button
    Friend WithEvents eBKP As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblFortschritt As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents btnCRBxxAufbereiten As System.Windows.Forms.Button
    Friend WithEvents tbxCRBxxLizenznummer As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents tbxCRBxxKundennummer As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents tbxCRBxxJahr As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents rbnCRBxxEn As System.Windows.Forms.RadioButton
    Friend WithEvents rbnCRBxxIt As System.Windows.Forms.RadioButton
    Friend WithEvents rbnCRBxxFr As System.Windows.Forms.RadioButton
    Friend WithEvents rbnCRBxxDe As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnDrawing As System.Windows.Forms.Button
    Friend WithEvents btnXXX2510 As System.Windows.Forms.Button
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents tbxLicenseID As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents tbxCustomerID As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents tbxJahr As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents rbnEn As System.Windows.Forms.RadioButton
    Friend WithEvents rbnIt As System.Windows.Forms.RadioButton
    Friend WithEvents rbnFr As System.Windows.Forms.RadioButton
    Friend WithEvents rbnDe As System.Windows.Forms.RadioButton
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents btnPRD2510 As System.Windows.Forms.Button
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents btnAllFilesOldStyle As System.Windows.Forms.Button
    Friend WithEvents btnPRDnewStyle As System.Windows.Forms.Button
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents btnUmspeichernCC1CCZ As System.Windows.Forms.Button
    Friend WithEvents tbxCCZtempFolder As System.Windows.Forms.TextBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents lblUmspeichernCC1CCZ_Fortschritt As System.Windows.Forms.Label
    Friend WithEvents btnBFZ As System.Windows.Forms.Button
    Friend WithEvents btnBFZ_alle As System.Windows.Forms.Button
    Friend WithEvents btnNSR As System.Windows.Forms.Button
    Friend WithEvents btnBHB2520 As System.Windows.Forms.Button
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents tbxLANLAVIKOnlineLizenznummer As System.Windows.Forms.TextBox
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents Label34 As System.Windows.Forms.Label

#Region " tbxConnection "

    ''' <summary>
    ''' Returns the box text untrimmed and unchecked; Anmelden_Click passes it straight to
    ''' Customer_Register.
    ''' </summary>
    Private ReadOnly Property CustomerID As String
        Get
            Return tbxCustomerID.Text
        End Get
    End Property
    ''' <summary>
    ''' Like CustomerID, the raw text of tbxLicenseID with no trimming or validation.
    ''' </summary>
    Private ReadOnly Property LicenseID As String
        Get
            Return tbxLicenseID.Text
        End Get
    End Property
    ''' <summary>
    ''' Read by every handler that talks to LANLAVIKOnline, either assigned to its WorkstationID or
    ''' passed to Connect.
    ''' </summary>
    Private ReadOnly Property WorkstationID As String
        Get
            Return tbxLANLAVIKOnlineWorkstationID.Text
        End Get
    End Property
#End Region 'tbxConnection

#Region " LANLAVIKOnline "
    ''' <summary>
    ''' Returns Nothing when no language is checked. Callers use it only after LANLAVIKFolder_for_tests
    ''' has required a language.
    ''' </summary>
    Private ReadOnly Property LANLAVIKSprache As String
        Get
            If rbnDe.Checked Then
                Return "de"
            ElseIf rbnFr.Checked Then
                Return "fr"
            ElseIf rbnIt.Checked Then
                Return "it"
            ElseIf rbnEn.Checked Then
                Return "en"
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' No range check here. Callers read it only after LANLAVIKFolder_for_tests has accepted the year,
    ''' so it lies between 1989 and 2088.
    ''' </summary>
    Private ReadOnly Property LANLAVIKJahr As Integer
        Get
            ' Val reads the leading number and CInt rounds it, so "2017" gives 2017 and "2017.4"
            ' gives 2017, matching the rounding that LANLAVIKFolder_for_tests applied when it
            ' accepted the year.
            Return CInt(Val(tbxJahr.Text))
        End Get
    End Property

    ''' <summary>
    ''' Reading this property has side effects: it can show message boxes, create folders and update
    ''' lblFolder. Each handler therefore reads it exactly once and keeps the result.
    ''' </summary>
    Private ReadOnly Property LANLAVIKFolder_for_tests As String
        Get
            ' The two-letter code becomes part of the folder name, so it must be set before any
            ' path is built.
            Dim Sprache As String = Nothing
            If rbnDe.Checked Then Sprache = "de"
            If rbnFr.Checked Then Sprache = "fr"
            If rbnIt.Checked Then Sprache = "it"
            If rbnEn.Checked Then Sprache = "en"
            If String.IsNullOrEmpty(Sprache) Then
                MsgBox("Bitte Sprache angeben.", MsgBoxStyle.Critical)
                Return Nothing
            End If

            ' Val takes the leading number, so empty or non-numeric text gives 0 and is rejected
            ' below; "2017.4" rounds to 2017.
            Dim Jahr As Double = Math.Round(Val(tbxJahr.Text.Trim()))
            If (Jahr < 1989 Or Jahr > 2088) Then
                MsgBox("Bitte Versionsjahr angeben.", MsgBoxStyle.Critical)
                Return Nothing
            End If

            ' The range check above keeps this conversion within Integer range.
            Dim intJahr As Integer = CInt(Jahr)

            ' The base folder is never created here; the user has to create it.
            Dim FolderPath As String = tbxLANLAVIKOnlineFolder.Text.Trim()
            If Not Directory.Exists(FolderPath) Then
                MsgBox("Bitte Aufbereitungs-Ordner erstellen:" & vbCrLf & FolderPath, MsgBoxStyle.Critical)
                Return Nothing
            End If
            ' Only the base folder and the year folder must already exist; everything below the
            ' year is created here. Example: base "C:\LANLAVIK", year 2017, German, Testcode "T1" gives
            ' "C:\LANLAVIK\2017\x\de-(T1)" with a "CC1" folder inside.
            FolderPath = Path.Combine(FolderPath, intJahr.ToString)
            If Not Directory.Exists(FolderPath) Then
                MsgBox("Bitte Datenordner des Versionsjahres erstellen:" & vbCrLf & FolderPath, MsgBoxStyle.Critical)
                Return Nothing
            End If

            ' "x" sits between the year folder and the language folder and is created when
            ' missing.
            FolderPath = Path.Combine(FolderPath, "x")
            If Not Directory.Exists(FolderPath) Then Directory.CreateDirectory(FolderPath)

            Dim Testcode As String = tbxTestcode.Text.Trim()
            If String.IsNullOrEmpty(Testcode) Then
                FolderPath = Path.Combine(FolderPath, Sprache)
            Else
                FolderPath = Path.Combine(FolderPath, Sprache & "-(" & Testcode & ")")
            End If
            If Not Directory.Exists(FolderPath) Then Directory.CreateDirectory(FolderPath)

            ' "CC1" is created inside the language folder, but the property returns the language
            ' folder itself, not this subfolder.
            Dim SubFolderPath As String = Path.Combine(FolderPath, "CC1")
            If Not Directory.Exists(SubFolderPath) Then Directory.CreateDirectory(SubFolderPath)

            ' Replaces the preview text with the full checked path. Refresh repaints the label at
            ' once, before the caller goes on to its LANLAVIKOnline call.
            lblFolder.Text = FolderPath
            lblFolder.Refresh()

            Return FolderPath
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Preview only: it checks nothing on disk and creates nothing. It shows the path down to "x",
    ''' without the language or Testcode part, and leaves the label empty while language or year is
    ''' invalid. Changes to tbxTestcode or tbxLANLAVIKOnlineFolder do not refresh it.
    ''' </summary>
    Private Sub rbnDe_CheckedChanged(sender As Object, e As EventArgs) Handles tbxJahr.TextChanged, rbnEn.CheckedChanged, rbnIt.CheckedChanged, rbnFr.CheckedChanged, rbnDe.CheckedChanged
        lblFolder.Text = Nothing

        Dim Sprache As String = Nothing
        If rbnDe.Checked Then Sprache = "de"
        If rbnFr.Checked Then Sprache = "fr"
        If rbnIt.Checked Then Sprache = "it"
        If rbnEn.Checked Then Sprache = "en"
        If String.IsNullOrEmpty(Sprache) Then Exit Sub

        ' The same parsing and 1989 to 2088 range as LANLAVIKFolder_for_tests, so the preview
        ' shows exactly for the years that property will accept.
        Dim Jahr As Double = Math.Round(Val(tbxJahr.Text.Trim()))
        If (Jahr < 1989 Or Jahr > 2088) Then Exit Sub
        Dim intJahr As Integer = CInt(Jahr)

        ' With an empty base folder, Path.Combine yields a relative preview such as "2017\x".
        Dim FolderPath As String = tbxLANLAVIKOnlineFolder.Text.Trim()
        FolderPath = Path.Combine(FolderPath, intJahr.ToString)
        FolderPath = Path.Combine(FolderPath, "x")
        lblFolder.Text = FolderPath
    End Sub

    ''' <summary>
    ''' Registers the customer with LANLAVIKOnline without calling LANLAVIKOnline_Connect first. The
    ''' object gets its workstation and folder settings from the properties set just before the
    ''' call.
    ''' </summary>
    Private Sub Anmelden_Click(sender As Object, e As EventArgs) Handles Anmelden.Click
        Dim LANLAVIKFolder As String = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKFolder) Then Exit Sub

        ' LANLAVIKFolder and TempFolder both receive the same working folder.
        LANLAVIKOnline.WorkstationID = WorkstationID
        LANLAVIKOnline.LANLAVIKFolder = LANLAVIKFolder
        LANLAVIKOnline.TempFolder = LANLAVIKFolder

        Dim fo As fsTritt = 1
        Dim retval = LANLAVIKOnline.Customer_Register(CustomerID, LicenseID, fo)
        ' A nonzero result means failure. The error text and title shown come from the LANLAVIKOnline
        ' object.
        If retval Then
            MsgBox(LANLAVIKOnline.ErrorText, MsgBoxStyle.Critical, LANLAVIKOnline.ErrorTitle)
        Else
            MsgBox("OK, angemeldet.", MsgBoxStyle.OkOnly)
        End If
    End Sub

    ''' <summary>
    ''' Builds two fixed file names inside the given folder, crblui1.cl1 and crbsig1.cl1, and
    ''' returns the result of LANLAVIKOnline.Connect unchanged. Both callers treat a nonzero value
    ''' as failure.
    ''' </summary>
    Private Function LANLAVIKOnline_Connect(ByVal WorkstationID As String, ByVal Folder As String) As Integer
        Dim LANLAVIKLuiFileName As String = Path.Combine(Folder, "crblui1.cl1")
        Dim LANLAVIKSigFileName As String = Path.Combine(Folder, "crbsig1.cl1")

        Return LANLAVIKOnline.Connect(LANLAVIKLuiFileName, LANLAVIKSigFileName, WorkstationID)
    End Function

    Private Sub NPKLizenzierung_Click(sender As Object, e As EventArgs) Handles NPKLizenzierung.Click
        Dim LANLAVIKFolder As String = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKFolder) Then Exit Sub

        ' On a nonzero result this stops in the debugger and exits without telling the user. The
        ' connection is made before WorkstationID and the folders are set on LANLAVIKOnline.
        Dim retval As Integer = LANLAVIKOnline_Connect(WorkstationID, LANLAVIKFolder)
        If retval Then System.Diagnostics.Debugger.Break() : Exit Sub

        ' Set only after a successful connect, and just before Create_NPKLizenzierung is called.
        LANLAVIKOnline.WorkstationID = WorkstationID
        LANLAVIKOnline.LANLAVIKFolder = LANLAVIKFolder
        LANLAVIKOnline.TempFolder = LANLAVIKFolder

        retval = LANLAVIKOnline.Create_NPKLizenzierung
        If retval Then
            System.Diagnostics.Debugger.Break() : Exit Sub
        Else
            ' The success message appears only when Create_NPKLizenzierung returns zero.
            MsgBox("OK, Lizenzierung gelesen.", MsgBoxStyle.OkOnly)
        End If
    End Sub

    ''' <summary>
    ''' Connects, then downloads the chapter directory for the selected language and year into the
    ''' working folder, showing the error text and title from LANLAVIKOnline when either step fails.
    ''' </summary>
    Private Sub NPKKapitelVerzeichnis_Click(sender As Object, e As EventArgs) Handles NPKKapitelVerzeichnis.Click
        Dim LANLAVIKFolder As String = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKFolder) Then Exit Sub

        ' Unlike NPKLizenzierung_Click, a failed connect shows LANLAVIKOnline's error text and
        ' title here instead of breaking into the debugger.
        Dim retval As Integer = LANLAVIKOnline_Connect(WorkstationID, LANLAVIKFolder)
        If retval Then MsgBox(LANLAVIKOnline.ErrorText, MsgBoxStyle.Critical, LANLAVIKOnline.ErrorTitle) : Exit Sub

        ' Re-read from the same controls that LANLAVIKFolder_for_tests has just checked, so the
        ' language is not Nothing and the year lies between 1989 and 2088.
        Dim LANLAVIKSprachKuerzel As String = LANLAVIKSprache
        Dim LANLAVIKJahrZahl As Integer = LANLAVIKJahr
        ' Unlike the licensing step, this sets no LANLAVIKOnline properties; the folder, language and
        ' year go in as arguments.
        retval = LANLAVIKOnline.Download_NPKKapitelVerzeichnis(LANLAVIKSprachKuerzel, LANLAVIKJahrZahl, LANLAVIKFolder, True)
        If retval Then
            MsgBox(LANLAVIKOnline.ErrorText, MsgBoxStyle.Critical, LANLAVIKOnline.ErrorTitle) : Exit Sub
        Else
            ' This message appears only when the download returns zero.
            MsgBox("OK, NPK-Kapitelverzeichnis eingelesen.", MsgBoxStyle.OkOnly)
        End If
    End Sub

End Class
