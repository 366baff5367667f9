' Tool handlers for a Windows Forms window. One handler builds a sorted NSR index file from a
' catalogue file and the CC1 files of a year and language, and another scans CC1 files for chapter
' groups without pure text positions. The rest register, connect, download structure data or
' manage workstations through a clsLANLAVIKOnline client. All handlers share that one client
' instance and set its WorkstationID, LANLAVIKFolder and TempFolder before calling it, so values
' set by one handler remain for the next. The CRBxxG handlers need a fixed order: the language and
' year controls fill lblCRBxxGOrdner, Gliederungen_Ordner_usw validates it and derives folder,
' language and year, Gliederungen_Anmelden registers and connects, and only then the download
' runs. A client result of 0 counts as success and the code treats any other value as failure,
' usually showing ErrorText and ErrorTitle.
Imports SSICRBCliWCFClientLib17

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Created once per form, so folder properties and WorkstationID set on it persist across
    ''' clicks; btnArbStatAbmelden_Click, for example, leaves WorkstationID set to the entered code.
    ''' </summary>
    Private LANLAVIKOnline As New clsLANLAVIKOnline

    ''' <summary>
    ''' Prefills the input boxes after InitializeComponent has created them; the same customer and
    ''' license values go into every section's pair of boxes, so each section starts with identical
    ''' credentials.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        Dim LANLAVIKOnlineFolder As String = "E:\LANLAVIK_Aufb\IxraRo"
        Dim LANLAVIKOnlineWorkstationID As String = "Dev&Test"
        Dim Kundennummer As String = "YOUR_CUSTOMER_NUMBER"
        Dim Lizenznummer As String = "YOUR_LICENSE_NUMBER"

        tbxLANLAVIKOnlineFolder.Text = LANLAVIKOnlineFolder
        tbxLANLAVIKOnlineWorkstationID.Text = LANLAVIKOnlineWorkstationID
        tbxLANLAVIKOnlineKundennummer.Text = Kundennummer
        tbxLANLAVIKOnlineLizenznummer.Text = Lizenznummer
        tbxCRBxxKundennummer.Text = Kundennummer
        tbxCRBxxLizenznummer.Text = Lizenznummer
        tbxCRBxxGKundennummer.Text = Kundennummer
        tbxCRBxxGLizenznummer.Text = Lizenznummer
        tbxCustomerID.Text = Kundennummer
        tbxLicenseID.Text = Lizenznummer
    End Sub

    ''' <summary>
    ''' Builds a tab-separated list of chapter lines from the catalogue and all CC1 files, sorts it,
    ''' writes it as a .txt file in the NSR folder and packs that file into a .bin cabinet; each
    ''' missing directory or file ends at Stop and Return, so nothing is written when one is absent.
    ''' </summary>
    Private Sub btnNSR_Click(sender As Object, e As EventArgs) Handles btnNSR.Click

        Stop


        Dim LANLAVIKFolder As String
        LANLAVIKFolder = LANLAVIKFolder_for_tests
        ' Returns without a message when LANLAVIKFolder_for_tests gives Nothing or an empty
        ' string.
        If String.IsNullOrEmpty(LANLAVIKFolder) Then Return

        ' The year as LANLAVIKFolder_for_tests has read and accepted it (Val: "2017a" gives 2017).
        Dim LANLAVIKJahr As Integer = CInt(Val(tbxJahr.Text))
        Dim Sprache As String = Nothing
        If rbnDe.Checked Then
            Sprache = "de"
        ElseIf rbnFr.Checked Then
            Sprache = "fr"
        ElseIf rbnIt.Checked Then
            Sprache = "it"
        End If
        ' Comparing a String with Nothing in VB also matches an empty string, so this is true
        ' exactly when none of the three language buttons is checked.
        If Sprache = Nothing Then
            Stop
            Return
        End If

        ' Indexfolder
        Dim IndexFolder As String = IO.Path.Combine(LANLAVIKFolder, "NSR_" + Sprache)
        ' Expected layout: LANLAVIKFolder\NSR_de (or NSR_fr, NSR_it) holding a CC1 subfolder with
        ' the catalogue file and the ws files.
        If Not IO.Directory.Exists(IndexFolder) Then
            Stop
            Return
        End If

        'CC1-Ordner suchen
        Dim CC1Folder As String
        CC1Folder = IO.Path.Combine(IndexFolder, "CC1")
        If Not IO.Directory.Exists(CC1Folder) Then
            Stop
            Return
        End If

        ' Filespec Catalog File
        Dim FileCat_FileSpec As String
        ' The year is reduced to its last two digits without padding: 2017 gives
        ' "LANLAVIK17de_csd.cc1.bin", but 2005 gives "LANLAVIK5de…".
        FileCat_FileSpec = IO.Path.Combine(CC1Folder, String.Format("LANLAVIK{0}{1}_csd.cc1.bin", LANLAVIKJahr Mod 100, Sprache))
        If Not IO.File.Exists(FileCat_FileSpec) Then
            Stop
            Return
        End If

        ' Filespec CC1
        Dim CC1_FileSpec_Pattern As String
        ' For 2017 and de this finds files such as LANLAVIK17de_ws001.cc1.bin; the order GetFiles
        ' returns does not matter here because every output line is sorted at the end.
        CC1_FileSpec_Pattern = String.Format("LANLAVIK{0}{1}_ws???.cc1.bin", LANLAVIKJahr Mod 100, Sprache)
        Dim CC1_FileSpecs() As String = IO.Directory.GetFiles(CC1Folder, CC1_FileSpec_Pattern)
        If CC1_FileSpecs.Length < 1 Then
            Stop
            Return
        End If

        ' Collects every output line. At least one CC1 file exists and each adds a header line, so
        ' the final newline can always be cut off before splitting, and Split then yields no empty
        ' last entry that would sort to the top.
        Dim sb As New System.Text.StringBuilder

        ' CatalogFile zerlegen
        Dim FileCat_Obj As New clsLANLAVIKFileCatalogue
        Dim FileCat_DokStr As String
        ' The same loader object reads the catalogue here and every CC1 file later into a string,
        ' which the clsNPKKV and clsNPKK parsers turn into Dok.
        FileCat_DokStr = FileCat_Obj.LANLAVIKFileCat_Load(FileCat_FileSpec)
        Dim FileCat_NPKKV_Obj As New clsNPKKV
        If Not FileCat_NPKKV_Obj.Dok_set_String(FileCat_DokStr) Then Stop

        'Filename NSR erstellen
        Dim NSR_Filename As String
        ' For 2017 and de the outputs are LANLAVIK17de_nsr.cc1.txt and LANLAVIK17de_nsr.cc1.bin in
        ' the NSR_de folder, not in CC1.
        NSR_Filename = String.Format("LANLAVIK{0}{1}_nsr.cc1", LANLAVIKJahr Mod 100, Sprache)
        Dim NSR_Filespec_txt As String = IO.Path.Combine(IndexFolder, NSR_Filename + ".txt")
        Dim NSR_Filespec_bin As String = IO.Path.Combine(IndexFolder, NSR_Filename + ".bin")

        ' NSR anfang
        ' alle Kapitel durchlaufen
        Dim FCGs = FileCat_NPKKV_Obj.Dok.Body.Gliederungen
        ' One line per catalogue chapter and one per subchapter, both with an empty second column
        ' (two tabs): chapter 7 becomes 007, two tabs, then the title. An empty Gliederung array
        ' adds nothing.
        For ix_FCG = 0 To FCGs.Gliederung.Length - 1
            Dim FCG = FCGs.Gliederung(ix_FCG)

            Dim Nummer As Integer = FCG.Nummer
            ' Line feeds inside titles become non-breaking spaces (Chr(160)), so a multi-line
            ' title stays on one output line and sorts with its number.
            Dim TitelNo As String = Replace(FCG.Text, vbLf, Chr(160))
            sb.AppendLine(Nummer.ToString("D3") + vbTab + vbTab + TitelNo)

            ' alle Unterkapitel eines Kapitels durchlaufen
            For ix_FCUG = 0 To FCG.UnterGliederung.Length - 1
                Dim FCUG = FCG.UnterGliederung(ix_FCUG)

                Nummer = FCUG.Nummer
                Dim TitelUK As String = Replace(FCUG.Text, vbLf, Chr(160))
                sb.AppendLine(Nummer.ToString("D3") + vbTab + vbTab + TitelUK)
            Next
        Next
        ' NSR-Ende

        ' alle CC1-Dokumente durchlaufen
        For Each CC1_FileSpec In CC1_FileSpecs
            lblFortschritt.Text = IO.Path.GetFileName(CC1_FileSpec)
            lblFortschritt.Refresh()

            ' CC1-File zerlegen
            Dim CC1_AllesAlsString As String
            CC1_AllesAlsString = FileCat_Obj.LANLAVIKFileCat_Load(CC1_FileSpec)
            Dim NPKK_Obj As New clsNPKK
            If Not NPKK_Obj.Dok_set_String(CC1_AllesAlsString) Then Stop

            ' Nummer holds the chapter number of this CC1 file and prefixes every line the file
            ' contributes, while .Nummer inside the With blocks is the chapter or position number
            ' of the object in scope.
            Dim Nummer As Integer
            With NPKK_Obj.Dok.Head.Kapitel
                Nummer = .Nummer
                Dim Titel As String = Replace(.Titel, vbLf, Chr(160))
                ' The header line puts a space and the two-digit issue year in the second column:
                ' chapter 12 with Ausgabejahr 2017 gives 012, tab, space, 17, tab, title.
                sb.AppendLine(Nummer.ToString("D3") + vbTab + " " + (CInt(.Ausgabejahr) Mod 100).ToString("D2") + vbTab + Titel)

            End With
            ' alle Notizpositionen eines Kapitels durchlaufen
            With NPKK_Obj.Dok.Body
                For ix_Pos = 0 To .Position.Length - 1
                    With .Position(ix_Pos)
                        ' Only positions whose number is a multiple of 1000 produce lines.
                        ' Example: 231000 gives just the subchapter line with 231, while 200000
                        ' also passes Mod 100000 and first adds a main-chapter line with 2, then
                        ' the subchapter line with 200.
                        If .Nummer Mod 1000 = 0 Then

                            ' Hauptkapitel
                            If .Nummer Mod 100000 = 0 Then
                                Dim Titel As String = Replace(.Text, vbLf, Chr(160))
                                ' Titles are cut before a non-breaking space followed by 30
                                ' hyphens; InStr counts from 1, so a match at 11 keeps the first
                                ' 10 characters through Substring(0, 10).
                                Dim Pos_PlZeichen As Integer = InStr(Titel, Chr(160) + New String("-"c, 30))
                                If Pos_PlZeichen > 0 Then Titel = Titel.Substring(0, Pos_PlZeichen - 1)
                                sb.AppendLine(Nummer.ToString("D3") + vbTab + (.Nummer \ 100000).ToString("D1") + vbTab + Titel)
                            End If

                            ' Unterkapitel
                            sb.AppendLine(Nummer.ToString("D3") + vbTab + (.Nummer \ 1000).ToString("D3") + vbTab + .Suchtitel)
                        End If
                    End With
                Next
            End With
        Next

        ' entferne letzten Zeilenumbruch
        sb.Remove(sb.Length - Environment.NewLine.Length, Environment.NewLine.Length)

        ' der eigentlichen Inhalt der Datei
        Dim FileContent() As String = Split(sb.ToString, Environment.NewLine)

        ' der Inhalt muss noch geordnet werden
        Array.Sort(FileContent)

        ' die Datei im Dateisystem erstellen
        IO.File.WriteAllLines(NSR_Filespec_txt, FileContent)

        ' The cabinet is built from the .txt file just written and saved under the .bin name
        ' beside it.
        Dim objCabFile As New vbxCabFile
        objCabFile.MakeCab_WithOneFile(NSR_Filespec_bin, NSR_Filespec_txt)

        MsgBox("Die Datei ist kreiert.", MsgBoxStyle.Information, "NPK Kapitelverzeichnis mit Stichwortregister")
    End Sub

    ''' <summary>
    ''' Connects with the shared client and downloads the NPK BKP data for LANLAVIKSprache and
    ''' LANLAVIKJahr. A failed download only shows a message, the drawing download for 13592 still
    ''' runs with its result ignored, and Fertig appears after any successful connect.
    ''' </summary>
    Private Sub btnBHB2520_Click(sender As Object, e As EventArgs) Handles btnBHB2520.Click
        Dim LANLAVIKFolder As String
        LANLAVIKFolder = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKFolder) Then Return
        If LANLAVIKOnline_Connect(WorkstationID, LANLAVIKFolder) <> 0 Then
            Stop
            Return
        End If
        If LANLAVIKOnline.Download_NPK_BKP(LANLAVIKSprache, LANLAVIKJahr, LANLAVIKFolder) <> 0 Then MsgBox("Fehler: Kein Einlesen von BKP möglich.", MsgBoxStyle.Critical)
        LANLAVIKOnline.Download_Blickfangzeichnung("13592", LANLAVIKFolder)

        MsgBox("Fertig.", MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' Scans the CC1 files of the year and chosen language and lists, at three levels, the groups
    ''' in which no position number has a nonzero last digit. Keys are the chapter number times
    ''' 1000000 plus the position number truncated to the level, so groups of different chapter
    ''' files stay apart while position numbers are below 1000000.
    ''' </summary>
    Private Sub btnReinerTextpositionsast_Click(sender As Object, e As EventArgs) Handles btnReinerTextpositionsast.Click
        Dim LANLAVIKJahr As String = tbxJahr.Text.Trim
        Dim Sprache As String = ""
        If rbnDe.Checked Then
            Sprache = "de"
        ElseIf rbnFr.Checked Then
            Sprache = "fr"
        ElseIf rbnIt.Checked Then
            Sprache = "it"
        End If

        Dim LANLAVIKFolder As String = tbxLANLAVIKOnlineFolder.Text.Trim
        If String.IsNullOrEmpty(LANLAVIKJahr) Or String.IsNullOrEmpty(Sprache) Then
            Stop
            Return
        End If

        ' Unlike btnNSR_Click, the path here is tbxLANLAVIKOnlineFolder\year\language\CC1, with
        ' the trimmed year text used as typed for the folder name.
        LANLAVIKFolder = IO.Path.Combine(LANLAVIKFolder, LANLAVIKJahr)
        LANLAVIKFolder = IO.Path.Combine(LANLAVIKFolder, Sprache)
        Dim CC1Folder As String
        CC1Folder = IO.Path.Combine(LANLAVIKFolder, "CC1")
        If Not IO.Directory.Exists(CC1Folder) Then
            Stop
            Return
        End If
        ' Val reads the leading number of the year; a year that is not numeric gives 0.
        Dim CC1_FileSpec_Pattern As String = String.Format("LANLAVIK{0}{1}_ws???.cc1.bin", CInt(Val(LANLAVIKJahr)) Mod 100, Sprache)
        Dim CC1_FileSpecs() As String = IO.Directory.GetFiles(CC1Folder, CC1_FileSpec_Pattern)
        If CC1_FileSpecs.Length < 1 Then
            Stop
            Return
        End If

        ' Sorting by file name fixes the processing order. A new group is recorded only when its
        ' key differs from the last recorded key, so a key that reappears after a different one
        ' gets a second entry with its own count.
        Array.Sort(CC1_FileSpecs)

        ' Capacity is indexes 0 to 10000 for main chapters and chapters and 0 to 100000 for
        ' subchapters; more distinct groups than that raise IndexOutOfRangeException.
        Const UB_KapNrs As Integer = 10000
        Dim arrHauptkapitel(UB_KapNrs) As Integer
        Dim arrHauptkapitelMitReinerTextposition(UB_KapNrs) As Integer
        Dim ix_Hauptkapitel As Integer = 0

        Dim arrKapitel(UB_KapNrs) As Integer
        Dim arrKapitelMitReinerTextposition(UB_KapNrs) As Integer
        Dim ix_Kapitel As Integer = 0

        Dim arrUnterkapitel(100000) As Integer
        Dim arrUnterkapitelMitReinerTextposition(100000) As Integer
        Dim ix_Unterkapitel As Integer = 0

        ' alle CC1-Dokumente durchlaufen
        Dim FileCat_Obj As New clsLANLAVIKFileCatalogue
        For Each CC1_FileSpec In CC1_FileSpecs
            lblFortschritt.Text = IO.Path.GetFileName(CC1_FileSpec)
            lblFortschritt.Refresh()
            ' CC1-File zerlegen
            Dim CC1_AllesAlsString As String
            CC1_AllesAlsString = FileCat_Obj.LANLAVIKFileCat_Load(CC1_FileSpec)
            Dim NPKKObj As New clsNPKK
            If Not NPKKObj.Dok_set_String(CC1_AllesAlsString) Then Stop

            ' Kapitel-Nummer
            Dim Kapitel As Integer

            ' MEH und EKG Einträge umgehen
            Kapitel = NPKKObj.Dok.Head.Kapitel.Nummer
            ' \ binds tighter than Mod, so this tests the tens digit of the chapter number: 112
            ' gives 11 Mod 10 = 1 and is scanned, while 102 gives 0 and is skipped.
            If Kapitel \ 10 Mod 10 <> 0 Then
                ' alle Notizpositionen eines Kapitels durchlaufen
                For Ix_Pos = 0 To NPKKObj.Dok.Body.Position.Length - 1
                    With NPKKObj.Dok.Body.Position(Ix_Pos)
                        Dim NPNo As Integer = .Nummer
                        Dim NPNo_1000 As Integer = NPNo \ 1000

                        ' Hauptkapitel oder Kapitel oder -Unterkapitel
                        If NPNo_1000 >= 100 Then

                            ' Example for chapter 112 and position 231405: main chapter key
                            ' 112200000, chapter key 112230000, subchapter key 112231000. Kapitel
                            ' * 1000000 fits in Integer only up to chapter 2147; a larger chapter
                            ' number overflows the multiplication.
                            Dim NPNo_Hauptkapitel As Integer = Kapitel * 1000000 + (NPNo \ 100000) * 100000
                            Dim NPNo_Kapitel As Integer = Kapitel * 1000000 + (NPNo \ 10000) * 10000
                            Dim NPNo_Unterkapitel As Integer = Kapitel * 1000000 + (NPNo \ 1000) * 1000

                            ' Starts the first group or opens a new one when the key changes; each
                            ' new group's counter begins at 0.
                            If ix_Hauptkapitel = 0 Then
                                ' noch kein Hauptkapitel da, dieses aufnehmen
                                arrHauptkapitel(0) = NPNo_Hauptkapitel
                                arrHauptkapitelMitReinerTextposition(0) = 0
                                ix_Hauptkapitel = 1
                            ElseIf NPNo_Hauptkapitel <> arrHauptkapitel(ix_Hauptkapitel - 1) Then
                                ' letztes Hauptkapitel abweichend, das neue Hauptkapitel aufnehmen
                                arrHauptkapitel(ix_Hauptkapitel) = NPNo_Hauptkapitel
                                arrHauptkapitelMitReinerTextposition(ix_Hauptkapitel) = 0
                                ix_Hauptkapitel += 1
                            End If
                            ' Example: 231405 counts for its main chapter and 231400 does not.
                            If NPNo Mod 10 <> 0 Then
                                ' reine Textposition gefunden
                                arrHauptkapitelMitReinerTextposition(ix_Hauptkapitel - 1) += 1
                            End If

                            ' Kapitel oder Unterkapitel?
                            If NPNo_1000 \ 10 Mod 10 <> 0 Then

                                If ix_Kapitel = 0 Then
                                    ' noch kein Kapitel da, dieses aufnehmen
                                    arrKapitel(0) = NPNo_Kapitel
                                    arrKapitelMitReinerTextposition(0) = 0
                                    ix_Kapitel = 1
                                ElseIf NPNo_Kapitel <> arrKapitel(ix_Kapitel - 1) Then
                                    ' letztes Kapitel abweichend, das neue Kapitel aufnehmen
                                    arrKapitel(ix_Kapitel) = NPNo_Kapitel
                                    arrKapitelMitReinerTextposition(ix_Kapitel) = 0
                                    ix_Kapitel += 1
                                End If
                                If NPNo Mod 10 <> 0 Then
                                    ' reine Textposition gefunden
                                    arrKapitelMitReinerTextposition(ix_Kapitel - 1) += 1
                                End If

                                ' Unterkapitel?
                                If NPNo_1000 Mod 10 <> 0 Then

                                    If ix_Unterkapitel = 0 Then
                                        ' noch kein Unterkapitel da, dieses aufnehmen
                                        arrUnterkapitel(0) = NPNo_Unterkapitel
                                        arrUnterkapitelMitReinerTextposition(0) = 0
                                        ix_Unterkapitel = 1
                                    ElseIf NPNo_Unterkapitel <> arrUnterkapitel(ix_Unterkapitel - 1) Then
                                        ' letztes Unterkapitel abweichend, das neue Unterkapitel aufnehmen
                                        arrUnterkapitel(ix_Unterkapitel) = NPNo_Unterkapitel
                                        arrUnterkapitelMitReinerTextposition(ix_Unterkapitel) = 0
                                        ix_Unterkapitel += 1
                                    End If
                                    If NPNo Mod 10 <> 0 Then
                                        ' reine Textposition gefunden
                                        arrUnterkapitelMitReinerTextposition(ix_Unterkapitel - 1) += 1
                                    End If

                                End If
                            End If
                        End If
                    End With
                Next
            End If
        Next

        Stop

        ' Clears the progress label, which still shows the last scanned file name.
        lblFortschritt.Text = ""
        lblFortschritt.Refresh()

        Dim strHauptkapitel As String = ""
        ' Each list keeps only the groups whose counter stayed 0, one key per line separated by
        ' line feeds; an empty list means every group had at least one pure text position.
        For ix = 0 To ix_Hauptkapitel - 1
            If arrHauptkapitelMitReinerTextposition(ix) = 0 Then
                strHauptkapitel &= arrHauptkapitel(ix).ToString & vbLf
            End If
        Next
        Dim strKapitel As String = ""
        For ix = 0 To ix_Kapitel - 1
            If arrKapitelMitReinerTextposition(ix) = 0 Then
                strKapitel &= arrKapitel(ix).ToString & vbLf
            End If
        Next
        Dim strUnterkapitel As String = ""
        For ix = 0 To ix_Unterkapitel - 1
            If arrUnterkapitelMitReinerTextposition(ix) = 0 Then
                strUnterkapitel &= arrUnterkapitel(ix).ToString & vbLf
            End If
        Next

        Stop

        ' Shows the lists in the order main chapters, chapters, subchapters, each in its own
        ' message box.
        MsgBox(strHauptkapitel)
        MsgBox(strKapitel)
        MsgBox(strUnterkapitel)


    End Sub

    ''' <summary>
    ''' Recomputes the target folder whenever a language button or the year changes. The label is
    ''' cleared first, so an unchecked language or a year outside 1989 to 2088 leaves it empty and
    ''' Gliederungen_Ordner_usw then refuses to run. The year is rounded: 2017.6 becomes 2018,
    ''' giving tbxLANLAVIKOnlineFolder\2018\de for German.
    ''' </summary>
    Private Sub rbnCRBxxGDe_CheckedChanged(sender As Object, e As EventArgs) Handles rbnCRBxxGEn.CheckedChanged, rbnCRBxxGIt.CheckedChanged, rbnCRBxxGFr.CheckedChanged, rbnCRBxxGDe.CheckedChanged, tbxCRBxxGJahr.TextChanged
        lblCRBxxGOrdner.Text = Nothing

        Dim Sprache As String = Nothing
        If rbnCRBxxGDe.Checked Then Sprache = "de"
        If rbnCRBxxGFr.Checked Then Sprache = "fr"
        If rbnCRBxxGIt.Checked Then Sprache = "it"
        If rbnCRBxxGEn.Checked Then Sprache = "en"
        If String.IsNullOrEmpty(Sprache) Then Return

        Dim Jahr As Double = Math.Round(Val(tbxCRBxxGJahr.Text.Trim))
        If Jahr < 1989 Or Jahr > 2088 Then Return
        Dim Versionsjahr As Integer = CInt(Jahr)

        Dim Ordner As String = tbxLANLAVIKOnlineFolder.Text.Trim
        Ordner = IO.Path.Combine(Ordner, Versionsjahr.ToString)
        Ordner = IO.Path.Combine(Ordner, Sprache)
        lblCRBxxGOrdner.Text = Ordner
    End Sub

    ''' <summary>
    ''' Validates the inputs for the CRBxxG downloads and returns them through the ByRef parameters;
    ''' every failure shows a message and returns False. The folder comes from lblCRBxxGOrdner, and
    ''' changing only tbxLANLAVIKOnlineFolder does not update that label, because its handler does
    ''' not listen to that box.
    ''' </summary>
    Private Function Gliederungen_Ordner_usw(ByRef Datenordner As String, ByRef Sprache As String, ByRef Versionsjahr As Integer) As Boolean
        Datenordner = lblCRBxxGOrdner.Text.Trim
        If String.IsNullOrEmpty(Datenordner) Then
            MsgBox("Es muss ein Datenordner angegeben werden.", MsgBoxStyle.Exclamation)
            Return False
        End If
        If Not IO.Directory.Exists(Datenordner) Then
            MsgBox("Folgender Datenordner muss vorhanden sein:" + vbCrLf + Datenordner, MsgBoxStyle.Critical)
            Return False
        End If

        Datenordner = IO.Path.Combine(Datenordner, "Gliederungen")
        ' The Gliederungen subfolder is created before language and year are checked, so it exists
        ' even when a later check fails; the Datenordner handed back is this subfolder.
        If Not IO.Directory.Exists(Datenordner) Then IO.Directory.CreateDirectory(Datenordner)

        If rbnCRBxxGDe.Checked Then Sprache = "de"
        If rbnCRBxxGFr.Checked Then Sprache = "fr"
        If rbnCRBxxGIt.Checked Then Sprache = "it"
        If rbnCRBxxGEn.Checked Then Sprache = "en"
        If String.IsNullOrEmpty(Sprache) Then
            MsgBox("Keine gültige Sprache erkannt.", MsgBoxStyle.Exclamation)
            Return False
        End If

        Dim Jahr As String = tbxCRBxxGJahr.Text.Trim
        ' The year is checked here without rounding: 2017.6 passes, and CInt rounds it to 2018,
        ' which matches the folder built by the label handler.
        If Val(Jahr) < 1989 Or Val(Jahr) > 2088 Then
            MsgBox("Ungültiges Versionsjahr", MsgBoxStyle.Critical)
            Return False
        End If
        Versionsjahr = CInt(Val(Jahr))

        Return True
    End Function

    ''' <summary>
    ''' Sets the shared client's workstation and both folders to the Gliederungen folder, registers
    ''' the customer, then connects; either nonzero result shows the client's error text and returns
    ''' False.
    ''' </summary>
    Private Function Gliederungen_Anmelden(Datenordner As String) As Boolean
        Dim Kundennummer As String = tbxCRBxxGKundennummer.Text.Trim
        Dim Lizenznummer As String = tbxCRBxxGLizenznummer.Text.Trim

        LANLAVIKOnline.WorkstationID = WorkstationID
        LANLAVIKOnline.LANLAVIKFolder = Datenordner
        LANLAVIKOnline.TempFolder = Datenordner
        If LANLAVIKOnline.Customer_Register(Kundennummer, Lizenznummer, 1) <> 0 Then
            MsgBox(LANLAVIKOnline.ErrorText, MsgBoxStyle.Critical, LANLAVIKOnline.ErrorTitle)
            Return False
        End If
        If LANLAVIKOnline_Connect(WorkstationID, Datenordner) <> 0 Then
            MsgBox(LANLAVIKOnline.ErrorText, MsgBoxStyle.Critical, LANLAVIKOnline.ErrorTitle)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Downloads BKP, then SKP and MKP, into the Gliederungen folder. Only a BKP failure aborts.
    ''' SKP and MKP are both attempted, each failure shows its own message, and the OK message
    ''' appears only when both returned 0.
    ''' </summary>
    Private Sub btnCRBxxGBKP_Click(sender As Object, e As EventArgs) Handles btnCRBxxGBKP.Click
        Dim Datenordner As String = Nothing
        Dim Sprache As String = Nothing
        Dim Versionsjahr As Integer = 0
        If Not Gliederungen_Ordner_usw(Datenordner, Sprache, Versionsjahr) Then Return
        If Not Gliederungen_Anmelden(Datenordner) Then Return

        ' Versionsjahr is reset after validation, so Download_BKP receives 0 rather than the
        ' entered year; the eBKP handler passes the validated year instead.
        Versionsjahr = 0
        If LANLAVIKOnline.Download_BKP("BKP", Sprache, Versionsjahr, Datenordner, True) <> 0 Then
            MsgBox("Fehler: Kein Einlesen von BKP möglich.", MsgBoxStyle.Critical)
            Return
        End If

        Dim FehlerSKP As Integer = LANLAVIKOnline.Download_BKP("SKP", Sprache, Versionsjahr, Datenordner, True)
        If FehlerSKP <> 0 Then MsgBox("Fehler: Kein Einlesen von SKP möglich.", MsgBoxStyle.Exclamation)

        Dim FehlerMKP As Integer = LANLAVIKOnline.Download_BKP("MKP", Sprache, Versionsjahr, Datenordner, True)
        If FehlerMKP <> 0 Then MsgBox("Fehler: Kein Einlesen von MKP möglich.", MsgBoxStyle.Information)

        If Not (FehlerSKP <> 0 Or FehlerMKP <> 0) Then MsgBox("OK, BKP eingelesen und aufbereitet.", MsgBoxStyle.OkOnly)
    End Sub

    Private Sub btnCRBxxGEKG_Click(sender As Object, e As EventArgs) Handles btnCRBxxGEKG.Click
        Dim Datenordner As String = Nothing
        Dim Sprache As String = Nothing
        Dim Versionsjahr As Integer = 0
        If Not Gliederungen_Ordner_usw(Datenordner, Sprache, Versionsjahr) Then Return
        If Not Gliederungen_Anmelden(Datenordner) Then Return

        ' As in the BKP handler, Download_EKG receives year 0 instead of the validated year.
        Versionsjahr = 0
        If LANLAVIKOnline.Download_EKG(Sprache, Versionsjahr, Datenordner, True) <> 0 Then
            MsgBox("Fehler: Kein Einlesen von EKG möglich.", MsgBoxStyle.Critical)
            Return
        End If

        MsgBox("OK, EKG eingelesen und aufbereitet.", MsgBoxStyle.OkOnly)
    End Sub

    Private Sub btnCRBxxGeBKP_Click(sender As Object, e As EventArgs) Handles btnCRBxxGeBKP.Click
        Dim Datenordner As String = Nothing
        Dim Sprache As String = Nothing
        Dim Versionsjahr As Integer = 0
        If Not Gliederungen_Ordner_usw(Datenordner, Sprache, Versionsjahr) Then Return
        If Not Gliederungen_Anmelden(Datenordner) Then Return

        ' eBKP-H must succeed before eBKP-T is tried; a failure of either returns after its
        ' message.
        If LANLAVIKOnline.Download_eBKP("eBKP-H", Sprache, Versionsjahr, Datenordner, True) <> 0 Then
            MsgBox("Fehler: Kein Einlesen von eBKP-H möglich.", MsgBoxStyle.Critical)
            Return
        End If

        Dim FehlerT As Integer = LANLAVIKOnline.Download_eBKP("eBKP-T", Sprache, Versionsjahr, Datenordner, True)
        If FehlerT <> 0 Then
            MsgBox("Fehler: Kein Einlesen von sBKP-T.", MsgBoxStyle.Exclamation)
            Return
        End If

        If FehlerT = 0 Then MsgBox("OK, eBKP eingelesen und aufbereitet.", MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' RegisteredWorkstations returns the count and fills WorkstationIDs by reference; the loop
    ''' relies on that count, so a count of 0 or less shows only the header.
    ''' </summary>
    Private Sub btnArbStatEinlesen_Click(sender As Object, e As EventArgs) Handles btnArbStatEinlesen.Click
        Dim WorkstationIDs() As String = Nothing
        Dim Kundennummer As String = tbxArbStatKundennummer.Text.Trim
        Dim Lizenznummer As String = tbxArbStatLizenznummer.Text.Trim

        Dim Anzahl As Integer = LANLAVIKOnline.RegisteredWorkstations(Kundennummer, Lizenznummer, WorkstationIDs)

        Dim Liste As String = "Workstation ID" + vbCrLf + "--------------------------------------" + vbCrLf
        For ix = 0 To Anzahl - 1
            Liste = Liste + WorkstationIDs(ix) + vbCrLf
        Next

        MsgBox(Liste, MsgBoxStyle.Information, "Angemeldete Arbeitsstationen")
    End Sub

    ''' <summary>
    ''' An empty code stops with a message. The entered code replaces WorkstationID on the shared
    ''' client before Unregister, and the result of Unregister is not checked.
    ''' </summary>
    Private Sub btnArbStatAbmelden_Click(sender As Object, e As EventArgs) Handles btnArbStatAbmelden.Click
        Dim Kundennummer As String = tbxArbStatKundennummer.Text.Trim
        Dim Lizenznummer As String = tbxArbStatLizenznummer.Text.Trim
        Dim Code As String = tbxArbStatCode.Text.Trim
        If String.IsNullOrEmpty(Code) Then
            MsgBox("Bitte Code Arbeitsstation angeben.", MsgBoxStyle.Exclamation)
            Return
        End If

        LANLAVIKOnline.WorkstationID = Code
        LANLAVIKOnline.Unregister(Kundennummer, Lizenznummer)
    End Sub

    ''' <summary>
    ''' Uses the same connect step as btnBHB2520_Click, but a failed download here stops without a
    ''' message box.
    ''' </summary>
    Private Sub btnMEH2510_Click(sender As Object, e As EventArgs) Handles btnMEH2510.Click
        Dim LANLAVIKFolder As String
        LANLAVIKFolder = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKFolder) Then Return
        If LANLAVIKOnline_Connect(WorkstationID, LANLAVIKFolder) <> 0 Then
            Stop
            Return
        End If
        If LANLAVIKOnline.Download_OldFile_MEH2510(LANLAVIKSprache, LANLAVIKJahr, LANLAVIKFolder, True) <> 0 Then
            Stop
            Return
        End If

        MsgBox("OK, MEH2510 runtergeladen.", MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' Subscribes under WorkstationID plus _User1, so PC1 becomes PC1_User1;
    ''' btnUnsubscribeClient_Click builds the same name, so both calls pass the same workstation
    ''' name.
    ''' </summary>
    Private Sub btnSubscribeClient_Click(sender As Object, e As EventArgs) Handles btnSubscribeClient.Click
        Dim LANLAVIKFolder As String
        LANLAVIKFolder = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKFolder) Then Return

        LANLAVIKOnline.LANLAVIKFolder = LANLAVIKFolder
        LANLAVIKOnline.TempFolder = LANLAVIKFolder
        If LANLAVIKOnline.SubscribeWorkstation(CustomerID, LicenseID, 1, WorkstationID & "_User1", 1) <> 0 Then
            MsgBox(LANLAVIKOnline.ErrorText, MsgBoxStyle.Critical, LANLAVIKOnline.ErrorTitle)
            Return
        End If

        MsgBox("OK, angemeldet.", MsgBoxStyle.OkOnly)
    End Sub

    Private Sub btnUnsubscribeClient_Click(sender As Object, e As EventArgs) Handles btnUnsubscribeClient.Click
        Dim LANLAVIKFolder As String
        LANLAVIKFolder = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKFolder) Then Return

        LANLAVIKOnline.LANLAVIKFolder = LANLAVIKFolder
        LANLAVIKOnline.TempFolder = LANLAVIKFolder
        If LANLAVIKOnline.UnsubscribeWorkstation(CustomerID, LicenseID, 1, WorkstationID & "_User1", 1) <> 0 Then
            MsgBox(LANLAVIKOnline.ErrorText, MsgBoxStyle.Critical, LANLAVIKOnline.ErrorTitle)
            Return
        End If

        MsgBox("OK, abgemeldet.", MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' Uses its own clsLANLAVIKOnline2 instance, not the shared client; Benutzer and Passwoerter
    ''' are paired by index.
    ''' </summary>
    Private Sub btn2Registrieren_Click(sender As Object, e As EventArgs) Handles btn2Registrieren.Click
        Dim LANLAVIKFolder As String
        LANLAVIKFolder = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKFolder) Then Return

        Stop

        Dim Benutzer() As String = {"demo-kunde"}
        Dim Passwoerter() As String = {"YOUR_PASSWORD"}
        Dim Admin As String = "demo-admin"

        Dim LANLAVIKOnline2 As New clsLANLAVIKOnline2
        LANLAVIKOnline2.LANLAVIKFolder = LANLAVIKFolder
        LANLAVIKOnline2.TempFolder = LANLAVIKFolder
        ' This client reports success as True, while the clsLANLAVIKOnline calls report it as 0.
        If LANLAVIKOnline2.Customer_Register(Benutzer, Passwoerter, Admin) Then
            MsgBox("OK", MsgBoxStyle.OkOnly)
            Return
        End If

        MsgBox(LANLAVIKOnline2.ErrorText, MsgBoxStyle.Critical, LANLAVIKOnline2.ErrorTitle)
    End Sub

    ''' <summary>
    ''' Connects first. TempFolder is set after the connect and before the download of the fixed
    ''' SIATEST_NPK files for de and 2017.
    ''' </summary>
    Private Sub btn2SIATESTKatalogsdatei_Click(sender As Object, e As EventArgs) Handles btn2SIATESTKatalogsdatei.Click
        Dim LANLAVIKFolder As String
        LANLAVIKFolder = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKFolder) Then Return

        Stop

        If LANLAVIKOnline_Connect(WorkstationID, LANLAVIKFolder) <> 0 Then
            Stop
            Return
        End If

        LANLAVIKOnline.TempFolder = LANLAVIKFolder
        If LANLAVIKOnline.Download_SIATEST_Katalogsdatei("SIATEST_NPK.zip", "SIATEST_NPK.lanlavik", "de", 2017, LANLAVIKFolder) = 0 Then
            MsgBox("OK", MsgBoxStyle.OkOnly)
            Return
        End If

        MsgBox(LANLAVIKOnline.ErrorText, MsgBoxStyle.Critical, LANLAVIKOnline.ErrorTitle)
    End Sub

    Private Sub btnLicenceInfo_Click(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Licence_Info fills Info by reference, and Info is shown only after a 0 result.
    ''' </summary>
    Private Sub btnLicenseInfo_Click(sender As Object, e As EventArgs) Handles btnLicenseInfo.Click
        Dim Info As String = Nothing
        If LANLAVIKOnline.Licence_Info(CustomerID, LicenseID, Info) <> 0 Then
            MsgBox(LANLAVIKOnline.ErrorText, MsgBoxStyle.Critical, LANLAVIKOnline.ErrorTitle)
            Return
        End If

        MsgBox(Info, MsgBoxStyle.Information, "Lizenz-Informationen")
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
    End Sub

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base Dispose run even if disposing the components throws; components
        ' are released only when disposing is True.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
