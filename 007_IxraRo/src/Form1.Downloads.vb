' Button handlers that drive the LANLAVIKOnline component. Many of them take the test folder from
' LANLAVIKFolder_for_tests, connect through LANLAVIKOnline_Connect and then call one or more
' Download_ methods. A second group builds a whole version year. The language and year controls
' compose the data folder shown in lblCRBxxOrdner. btnCRBxxAufbereiten then signs in, creates CC1,
' and downloads the licensed NPK chapters and the remaining files into "Alle Dateien". After that,
' btnCRBxxAufbereitenPRD turns the PRD2510, PRD2520 and PRD2550 files found there into PRD
' catalogue files in CC1. PRDFile_createContent and p_LiesDatei850 do that conversion and are
' shared with btnPRD2510, so the PRD step depends on the NPK step having run first on the same
' data folder.
Option Explicit On
Imports System.IO
Imports System.IO.Compression
Imports System.Text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Downloads one NPK chapter into the test folder, using the current LANLAVIKSprache and
    ''' LANLAVIKJahr settings rather than the CRBxx controls.
    ''' </summary>
    Private Sub NPKKapitel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NPKKapitel.Click
        Dim LANLAVIKOnlineFolder_for_tests As String

        LANLAVIKOnlineFolder_for_tests = LANLAVIKFolder_for_tests
        ' Without a test folder nothing is connected or downloaded; the handler just returns
        ' without a message.
        If String.IsNullOrEmpty(LANLAVIKOnlineFolder_for_tests) Then Return

        Dim KapitelNr As Integer


        ' Val gives 0 for empty or non-numeric text, so such input falls below 100 and is rejected
        ' like any number outside 100 to 799.
        KapitelNr = Val(tbxKapitelNr.Text)
        If (KapitelNr < 100) Or (KapitelNr > 799) Then
            System.Diagnostics.Debugger.Break()
            Return
        End If


        ' A non-zero result from LANLAVIKOnline_Connect means failure; the handler stops in an
        ' attached debugger and returns without any message, and the other handlers below follow
        ' the same pattern.
        If LANLAVIKOnline_Connect(WorkstationID, LANLAVIKOnlineFolder_for_tests) <> 0 Then
            System.Diagnostics.Debugger.Break()
            Return
        End If

        If LANLAVIKOnline.Download_NPKKapitel(KapitelNr, LANLAVIKSprache, LANLAVIKJahr, LANLAVIKOnlineFolder_for_tests, True) <> 0 Then
            System.Diagnostics.Debugger.Break()
            Return
        End If

        MsgBox("OK, Kapitel " & KapitelNr & " eingelesen.")

    End Sub

    Private Sub btnGliederungsliste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGliederungsliste.Click
        Dim LANLAVIKOnlineFolder_for_tests As String

        LANLAVIKOnlineFolder_for_tests = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKOnlineFolder_for_tests) Then Return

        If LANLAVIKOnline_Connect(WorkstationID, LANLAVIKOnlineFolder_for_tests) <> 0 Then
            System.Diagnostics.Debugger.Break()
            Return
        End If

        ' A failed download is reported but does not end the handler: InfoTXT is still shown
        ' afterwards, whatever it holds at that point.
        If LANLAVIKOnline.Download_GLDVersionen(LANLAVIKSprache) <> 0 Then
            MsgBox("Fehler: Kein Einlesen von Gliederungs-Versionen möglich.", MsgBoxStyle.Critical)
        End If

        MsgBox(LANLAVIKOnline.InfoTXT, MsgBoxStyle.Information)


    End Sub

    Private Sub BKP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BKP.Click
        Dim LANLAVIKOnlineFolder_for_tests As String

        LANLAVIKOnlineFolder_for_tests = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKOnlineFolder_for_tests) Then Return

        If LANLAVIKOnline_Connect(WorkstationID, LANLAVIKOnlineFolder_for_tests) <> 0 Then
            System.Diagnostics.Debugger.Break()
            Return
        End If

        ' BKP
        Dim LANLAVIKJahr_für_BKP As Integer = LANLAVIKJahr
        ' The value taken from LANLAVIKJahr is always overwritten with 0, so all three catalogues
        ' below are requested without a version year.
        LANLAVIKJahr_für_BKP = 0 ' Keine Unterteilung nach Jahr
        ' BKP, SKP and MKP are each tried on their own. A failure only shows a message, with a
        ' different icon per catalogue, and the next download still runs, so "Fertig." appears in
        ' every case.
        If LANLAVIKOnline.Download_BKP("BKP", LANLAVIKSprache, LANLAVIKJahr_für_BKP, LANLAVIKOnlineFolder_for_tests, True) <> 0 Then
            MsgBox("Fehler: Kein Einlesen von BKP möglich.", MsgBoxStyle.Critical)
        End If

        ' SKP
        If LANLAVIKOnline.Download_BKP("SKP", LANLAVIKSprache, LANLAVIKJahr_für_BKP, LANLAVIKOnlineFolder_for_tests, True) <> 0 Then
            MsgBox("Fehler: Kein Einlesen von SKP möglich.", MsgBoxStyle.Exclamation)
        End If

        ' MKP
        If LANLAVIKOnline.Download_BKP("MKP", LANLAVIKSprache, LANLAVIKJahr_für_BKP, LANLAVIKOnlineFolder_for_tests, True) <> 0 Then
            MsgBox("Fehler: Kein Einlesen von MKP möglich.", MsgBoxStyle.Information)
        End If


        MsgBox("Fertig.")

    End Sub

    Private Sub EKG_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EKG.Click
        Dim LANLAVIKOnlineFolder_for_tests As String

        LANLAVIKOnlineFolder_for_tests = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKOnlineFolder_for_tests) Then Return

        If LANLAVIKOnline_Connect(WorkstationID, LANLAVIKOnlineFolder_for_tests) <> 0 Then
            System.Diagnostics.Debugger.Break()
            Return
        End If

        ' As for the BKP catalogues, EKG is requested with year 0. Unlike BKP_Click, a failed
        ' download ends the handler before the success message.
        Dim LANLAVIKJahr_für_BKP As Integer = LANLAVIKJahr
        LANLAVIKJahr_für_BKP = 0 ' Keine Unterteilung nach Jahr
        ' EKG 
        If LANLAVIKOnline.Download_EKG(LANLAVIKSprache, LANLAVIKJahr_für_BKP, LANLAVIKOnlineFolder_for_tests, True) <> 0 Then
            MsgBox("Fehler: Kein Einlesen von EKG möglich.", MsgBoxStyle.Critical)
            Return
        End If

        MsgBox("OK, BKP eingelesen und aufbereitet.")

    End Sub

    Private Sub eBKP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles eBKP.Click
        Dim LANLAVIKOnlineFolder_for_tests As String

        LANLAVIKOnlineFolder_for_tests = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKOnlineFolder_for_tests) Then Return

        If LANLAVIKOnline_Connect(WorkstationID, LANLAVIKOnlineFolder_for_tests) <> 0 Then
            System.Diagnostics.Debugger.Break()
            Return
        End If

        Dim LANLAVIKJahr_für_BKP As Integer = LANLAVIKJahr
        LANLAVIKJahr_für_BKP = 0 ' Keine Unterteilung nach Jahr
        ' eBKP-H and eBKP-T are both fetched with year 0, and neither depends on the other's
        ' result.
        If LANLAVIKOnline.Download_eBKP("eBKP-H", LANLAVIKSprache, LANLAVIKJahr_für_BKP, LANLAVIKOnlineFolder_for_tests, True) <> 0 Then
            MsgBox("Fehler: Kein Einlesen von eBKP-H möglich.", MsgBoxStyle.Critical)
        End If

        If LANLAVIKOnline.Download_eBKP("eBKP-T", LANLAVIKSprache, LANLAVIKJahr_für_BKP, LANLAVIKOnlineFolder_for_tests, True) <> 0 Then
            MsgBox("Fehler: Kein Einlesen von eBKP-T möglich.", MsgBoxStyle.Critical)
        End If

        ' "Alte" eBKP-H (Version 2009) - nur für Deutsch
        If LANLAVIKSprache = "de" Then
            ' For German only, eBKP-H is fetched a second time with the fixed year 2009 instead of
            ' 0, into the same test folder.
            If LANLAVIKOnline.Download_eBKP("eBKP-H", LANLAVIKSprache, 2009, LANLAVIKOnlineFolder_for_tests, True) <> 0 Then
                MsgBox("Fehler: Kein Einlesen von eBKP-H (Deutsch, Version 2009) möglich.", MsgBoxStyle.Critical)
            End If
        End If

        MsgBox("Fertig.")


    End Sub

    Private Sub btnAllFilesOldStyle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAllFilesOldStyle.Click
        Dim LANLAVIKOnlineFolder_for_tests As String

        ' The handler stops in an attached debugger before doing anything. It stops again after
        ' showing ErrorText and ErrorTitle if the download fails.
        System.Diagnostics.Debugger.Break()

        LANLAVIKOnlineFolder_for_tests = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKOnlineFolder_for_tests) Then Return


        If LANLAVIKOnline_Connect(WorkstationID, LANLAVIKOnlineFolder_for_tests) <> 0 Then
            System.Diagnostics.Debugger.Break()
            Return
        End If

        ' "Alle Dateien" is the same subfolder name that GesamtesJahrAufbereiten_NPK passes and
        ' that GesamtesJahrAufbereiten_PRD later looks for under its data folder.
        If LANLAVIKOnline.Download_AllFilesOldStyle(LANLAVIKSprache, LANLAVIKJahr, LANLAVIKOnlineFolder_for_tests, "Alle Dateien") <> 0 Then
            MsgBox(LANLAVIKOnline.ErrorText, MsgBoxStyle.Critical, LANLAVIKOnline.ErrorTitle)
            System.Diagnostics.Debugger.Break()

            Return
        End If


        MsgBox("OK, alle alten Dateien des LANLAVIK runtergeladen.")

    End Sub

    Private Sub btnXXX2510_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnXXX2510.Click
        Dim LANLAVIKOnlineFolder_for_tests As String

        System.Diagnostics.Debugger.Break()

        LANLAVIKOnlineFolder_for_tests = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKOnlineFolder_for_tests) Then Exit Sub


        If LANLAVIKOnline_Connect(WorkstationID, LANLAVIKOnlineFolder_for_tests) <> 0 Then
            System.Diagnostics.Debugger.Break()
            Exit Sub
        End If

        ' A failure here gives no message, only a debugger stop; the success message appears only
        ' when the result is 0.
        If LANLAVIKOnline.Download_FilesOldStyle(LANLAVIKSprache, LANLAVIKJahr, LANLAVIKOnlineFolder_for_tests, True) <> 0 Then
            System.Diagnostics.Debugger.Break()

            Exit Sub
        End If

        MsgBox("OK, alte Dateien LANLAVIK2510 runtergeladen.")

    End Sub

    Private Sub btnSIATEST_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSIATEST.Click
        Dim LANLAVIKOnlineFolder_for_tests As String

        LANLAVIKOnlineFolder_for_tests = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKOnlineFolder_for_tests) Then Exit Sub

        If LANLAVIKOnline_Connect(WorkstationID, LANLAVIKOnlineFolder_for_tests) <> 0 Then
            System.Diagnostics.Debugger.Break()
            Exit Sub
        End If

        If LANLAVIKOnline.Download_FilesOldStyle_SIATEST(LANLAVIKSprache, LANLAVIKJahr, LANLAVIKOnlineFolder_for_tests) <> 0 Then
            System.Diagnostics.Debugger.Break()
            Exit Sub
        End If

        MsgBox("OK, das Programm SIATEST mit Katalogsdatei ist heruntergeladen.")

    End Sub


    ''' <summary>
    ''' Builds the PRD catalogue from PRD2510, PRD2520 and PRD2550 lying directly in the test
    ''' folder, without connecting to the online service. It saves the result into that same folder,
    ''' not into CC1.
    ''' </summary>
    Private Sub btnPRD2510_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPRD2510.Click
        Dim LANLAVIKOnlineFolder_for_tests As String

        System.Diagnostics.Debugger.Break()

        LANLAVIKOnlineFolder_for_tests = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKOnlineFolder_for_tests) Then Exit Sub

        Dim DateiPRD2510 As String
        Dim DateiPRD2520 As String
        Dim DateiPRD2550 As String

        ' Pfad der Dateien
        DateiPRD2510 = IO.Path.Combine(LANLAVIKOnlineFolder_for_tests, "PRD2510")
        DateiPRD2520 = IO.Path.Combine(LANLAVIKOnlineFolder_for_tests, "PRD2520")
        DateiPRD2550 = IO.Path.Combine(LANLAVIKOnlineFolder_for_tests, "PRD2550")

        ' PRD erstellen
        Dim ContentPRD As Object
        ContentPRD = PRDFile_createContent(DateiPRD2510, DateiPRD2520, DateiPRD2550)
        ' ContentPRD is Nothing when PRD2510 or PRD2520 cannot be read. The Object value is
        ' converted to String for this check, so Nothing counts as empty.
        If String.IsNullOrEmpty(ContentPRD) Then
            MsgBox("Fehler beim Erstellen der PRD-Datei.")
            System.Diagnostics.Debugger.Break()
            Exit Sub
        End If


        Dim Sprache As String
        Sprache = LANLAVIKSprache

        Dim PRD_TargetFilename As String
        ' Year is zero-padded, e.g. 2005 → "LANLAVIK05de_pr.cc1". The file is written into the test
        ' folder itself, not into CC1.
        PRD_TargetFilename = "LANLAVIK" & (LANLAVIKJahr Mod 100).ToString("00") & Sprache.ToLower & "_pr.cc1"
        Dim PRD_TargetFilepath As String
        PRD_TargetFilepath = IO.Path.Combine(LANLAVIKOnlineFolder_for_tests, PRD_TargetFilename)

        Dim clsFC As New clsLANLAVIKFileCatalogue
        ' LANLAVIKFileCat_Save returns 0 on success; any other value is treated as failure and
        ' ends the handler.
        If clsFC.LANLAVIKFileCat_Save(PRD_TargetFilepath, ContentPRD) <> 0 Then
            MsgBox("Fehler beim Speichern der PRD-Datei.")
            System.Diagnostics.Debugger.Break()
            Return
        End If

        ' Only when ProgramWithDialogue is set is a readable copy written as well. LF is turned
        ' into CRLF so it shows Windows line breaks, and File.WriteAllText writes it as UTF-8.
        If My.Application.ProgramWithDialogue Then
            ' Zu Testzwecken: (txt)-Datei erstellen
            Dim PRD2_TargetFilepath As String
            ' Example: the target "LANLAVIK05de_pr.cc1" gets the copy
            ' "(txt)LANLAVIK05de_pr.cc1.txt" next to it.
            PRD2_TargetFilepath = IO.Path.Combine(LANLAVIKOnlineFolder_for_tests, "(txt)" & PRD_TargetFilename & ".txt")

            Dim NewContentPRD As Object
            NewContentPRD = ContentPRD.Replace(vbLf, vbCrLf)
            IO.File.WriteAllText(PRD2_TargetFilepath, NewContentPRD)
        End If


        MsgBox("OK, die PRD-Datei erstellt.")

    End Sub

    ''' <summary>
    ''' Joins the PRD source files into one LF-separated text with two sections framed by three
    ''' lines holding only ".". The first section has one tab-separated line per PRD2510 product;
    ''' the second holds the PRD2520 lines padded to 22 characters. PRD2510 and PRD2520 must be
    ''' readable or Nothing is returned. A missing or empty PRD2550 only leaves the two extra fields
    ''' empty.
    ''' </summary>
    Private Function PRDFile_createContent(ByVal DateiPRD2510 As String, ByVal DateiPRD2520 As String, ByVal DateiPRD2550 As String) As Object
        Dim Zeilen2510() As String = Nothing
        Dim Zeilen2510_anzl As Integer
        Dim Zeilen2520() As String
        Dim Zeilen2520_anzl As Integer
        Dim Zeilen2550() As String
        Dim Zeilen2550_anzl As Integer

        If p_LiesDatei850(DateiPRD2510, Zeilen2510, Zeilen2510_anzl) = False Then Return Nothing
        If p_LiesDatei850(DateiPRD2520, Zeilen2520, Zeilen2520_anzl) = False Then Return Nothing
        ' Zeilen2550 stays Nothing in that case, but its count of 0 keeps the search loop below
        ' from touching it.
        If p_LiesDatei850(DateiPRD2550, Zeilen2550, Zeilen2550_anzl) = False Then Zeilen2550_anzl = 0

        Dim SB As New System.Text.StringBuilder
        SB.Append(".")
        SB.Append(vbLf)

        For i2510 As Integer = 0 To Zeilen2510_anzl - 1
            Dim ZWork2510_184 As String

            ' Padding to 184 characters keeps the Substring calls for the first nine fields inside
            ' the string even for short lines.
            ZWork2510_184 = Zeilen2510(i2510).PadRight(184)
            If ZWork2510_184.TrimEnd = "" Then Continue For

            Dim ZWork2510total As String
            Dim ZBesonderheiten As String = Nothing

            For i2550 As Integer = 0 To Zeilen2550_anzl - 1
                ' A PRD2550 line belongs to a product when its first 6 characters match the
                ' product key. Only the first match is used; a shorter line matches none.
                If Strings.Left(Zeilen2550(i2550), 6) = ZWork2510_184.Substring(0, 6) Then
                    ZBesonderheiten = Zeilen2550(i2550).Substring(6)
                    Exit For
                End If
            Next
            ' In VB, comparing a String with Nothing using = is also true for an empty string;
            ' either way, a product without a match gets an empty extra text.
            If ZBesonderheiten = Nothing Then ZBesonderheiten = ""
            ' The extra text is padded to 160 so the combined line is at least 344 characters
            ' long, enough for the last field at offset 264 plus 80.
            ZWork2510total = ZWork2510_184 & ZBesonderheiten.PadRight(160)

            Dim Felder As String()
            ' Fixed column layout: widths 6, 30, 30, 30, 30, 4, 24, 15 and 15 fill the 184
            ' characters of PRD2510, followed by two 80-character fields from PRD2550. Example:
            ' PRD2550 line "123456Abc" for product key "123456" yields "Abc" as field ten and an
            ' empty field eleven. Trailing spaces are trimmed from every field.
            Felder = New String() {
                    ZWork2510total.Substring(0, 6).TrimEnd,
                    ZWork2510total.Substring(6, 30).TrimEnd,
                    ZWork2510total.Substring(36, 30).TrimEnd,
                    ZWork2510total.Substring(66, 30).TrimEnd,
                    ZWork2510total.Substring(96, 30).TrimEnd,
                    ZWork2510total.Substring(126, 4).TrimEnd,
                    ZWork2510total.Substring(130, 24).TrimEnd,
                    ZWork2510total.Substring(154, 15).TrimEnd,
                    ZWork2510total.Substring(169, 15).TrimEnd,
                    ZWork2510total.Substring(184, 80).TrimEnd,
                    ZWork2510total.Substring(264, 80).TrimEnd
                }

            ' Zeile zusammensetzen und zu SB hinzufügen
            For iFeld As Integer = 0 To Felder.Length - 1
                ' Empty fields still get their tab, so every product line has exactly 11 fields
                ' and 10 tabs.
                If iFeld > 0 Then SB.Append(vbTab)
                SB.Append(Felder(iFeld))
            Next
            SB.Append(vbLf)

        Next

        SB.Append(".")
        SB.Append(vbLf)

        For i2520 As Integer = 0 To Zeilen2520_anzl - 1
            Dim ZWork2520_22 As String

            ' Lines are padded to at least 22 characters; longer lines are written whole, and
            ' blank ones are skipped.
            ZWork2520_22 = Zeilen2520(i2520).PadRight(22)
            If ZWork2520_22.TrimEnd = "" Then Continue For

            SB.Append(ZWork2520_22 & vbLf)

        Next

        SB.Append(".")
        SB.Append(vbLf)

        Return SB.ToString
    End Function

    ''' <summary>
    ''' Liest eine DOS-Datei
    ''' </summary>
    ''' <returns>True = OK</returns>
    Private Function p_LiesDatei850(ByVal pathDatei As String, ByRef Zeilen() As String, ByRef Zeilenanzahl As Integer) As Boolean

        ' Every failure path, including an exception while reading, sets Zeilen to Nothing and the
        ' count to 0 before returning False, so callers can rely on the count alone.
        Try
            If File.Exists(pathDatei) = False Then
                Zeilen = Nothing
                Zeilenanzahl = 0
                Return False
            End If

            ' The file bytes are decoded with code page 850, and ReadAllLines splits on CR, LF or
            ' CRLF.
            Zeilen = File.ReadAllLines(pathDatei, Encoding.GetEncoding(850))

            If Zeilen Is Nothing OrElse Zeilen.Length < 1 Then
                Zeilen = Nothing
                Zeilenanzahl = 0
                Return False
            End If

            Zeilenanzahl = Zeilen.Length
            ' Only the last line is checked. It is left out if it is blank or starts with
            ' byte 26 of code page 850, the DOS end-of-file mark. OrElse ensures GetBytes is only
            ' called on a non-blank line.
            If String.IsNullOrEmpty(Zeilen(Zeilenanzahl - 1).Trim) OrElse
            Encoding.GetEncoding(850).GetBytes(Zeilen(Zeilenanzahl - 1))(0) = 26 Then
                ' Zeilen keeps its full length and only the count shrinks. Example: a three-line
                ' file whose last line is the end mark gives an array of 3 and a count of 2, and
                ' callers loop only up to count minus 1.
                Zeilenanzahl = Zeilenanzahl - 1
            End If
            ' A file holding only a blank or end-mark line ends here as a failure.
            If Zeilenanzahl < 1 Then
                Zeilen = Nothing
                Zeilenanzahl = 0
                Return False
            End If

            Return True
        Catch ex As Exception
            Zeilen = Nothing
            Zeilenanzahl = 0
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Downloads one Blickfangzeichnung per entry of the list file "(_BFZ_2).txt" in the test
    ''' folder into its "Drawings" subfolder, which must already exist.
    ''' </summary>
    Private Sub btnDrawing_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDrawing.Click
        Dim LANLAVIKOnlineFolder_for_tests As String

        LANLAVIKOnlineFolder_for_tests = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKOnlineFolder_for_tests) Then Exit Sub


        Dim i As Integer

        If LANLAVIKOnline_Connect(WorkstationID, LANLAVIKOnlineFolder_for_tests) <> 0 Then
            System.Diagnostics.Debugger.Break()
            Exit Sub
        End If


        Dim DrawingFolder As String
        DrawingFolder = IO.Path.Combine(LANLAVIKOnlineFolder_for_tests, "Drawings")
        If IO.Directory.Exists(DrawingFolder) = False Then
            System.Diagnostics.Debugger.Break()
            Return
        End If

        ' ReadAllLines raises an exception if the list file is missing, and nothing in this
        ' handler catches it.
        Dim Zeilen() As String = IO.File.ReadAllLines(IO.Path.Combine(LANLAVIKOnlineFolder_for_tests, "(_BFZ_2).txt"))

        For i = 0 To Zeilen.Length - 1
            If Not String.IsNullOrEmpty(Zeilen(i)) Then
                Dim BFZnr As String
                ' The first 5 characters of each non-empty line in "(_BFZ_2).txt" (a shorter line
                ' whole) are taken as the drawing number.
                BFZnr = Strings.Left(Zeilen(i), 5)
                ' The download result is not checked, so a failing number does not stop the
                ' remaining ones.
                LANLAVIKOnline.Download_Blickfangzeichnung(BFZnr, DrawingFolder)
            End If
        Next

        MsgBox("Fertig. Alle Blickfangzeichnungen sind heruntergeladen.", MsgBoxStyle.Exclamation)

    End Sub

    Private Sub btnPRDnewStyle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPRDnewStyle.Click
        Dim LANLAVIKOnlineFolder_for_tests As String = LANLAVIKFolder_for_tests
        If String.IsNullOrEmpty(LANLAVIKOnlineFolder_for_tests) Then Exit Sub

        If LANLAVIKOnline_Connect(WorkstationID, LANLAVIKOnlineFolder_for_tests) <> 0 Then
            System.Diagnostics.Debugger.Break()
            Exit Sub
        End If

        System.Diagnostics.Debugger.Break()

    End Sub


    ''' <summary>
    ''' Builds a version year in the data folder chosen by the CRBxx controls: validation, online
    ''' sign-in, creation of CC1, then the NPK download. The PRD step is a separate button and needs
    ''' the "Alle Dateien" folder and CC1 that this run leaves behind.
    ''' </summary>
    Private Sub btnCRBxxAufbereiten_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCRBxxAufbereiten.Click

        Dim Datenordner As String = Nothing
        Dim Sprache As String = Nothing
        Dim Versionsjahr As Integer = 0

        If GesamtesJahrAufbereiten_Ordner_usw(Datenordner, Sprache, Versionsjahr) = False Then Return

        ' The emptiness check has to come before the sign-in, which creates the
        ' LANLAVIKOnline-Anmeldung subfolder inside the data folder. A second run in the same
        ' folder is therefore refused.
        If Directory.GetFileSystemEntries(Datenordner).Length > 0 Then
            MsgBox("Der Datenordner muss leer sein.", MsgBoxStyle.Critical)
            Return
        End If

        lblFortschritt.Text = "LANLAVIK Online Anmeldung"
        lblFortschritt.Refresh()

        ' 2. LANLAVIK Online Anmeldung 
        Dim LANLAVIKOnline_Anmeldeordner As String = Nothing
        If GesamtesJahrAufbereiten_LANLAVIKOnlineAnmelden(Datenordner, LANLAVIKOnline_Anmeldeordner) = False Then
            Return
        End If

        ' Der Ordner "CC1" wird somit spezifiziert:
        Directory.CreateDirectory(Path.Combine(Datenordner, "CC1"))

        ' Timing covers only the NPK step. GesamtesJahrAufbereiten_NPK returns no result, so the
        ' finished message appears even after download errors.
        Dim Datumszeit_Start As Date
        Datumszeit_Start = Now

        ' 5. NPK
        GesamtesJahrAufbereiten_NPK(Datenordner, Sprache, Versionsjahr, LANLAVIKOnline_Anmeldeordner)

        Dim Datumszeit_ende As Date
        Datumszeit_ende = Now

        lblFortschritt.Text = ""
        lblFortschritt.Refresh()

        Dim Dauer As Long
        Dauer = DateDiff(DateInterval.Second, Datumszeit_Start, Datumszeit_ende)
        MsgBox("Die Aufbereitung der NPK-Kapitel ist fertig." & vbCrLf &
                "Dauer: " & Dauer.ToString & " Sekunden.", MsgBoxStyle.Information)

    End Sub

    ''' <summary>
    ''' Reads and checks the inputs shared by the whole-year steps and returns them ByRef. On the
    ''' first problem it shows a message and returns False, leaving the later outputs unset. The
    ''' data folder comes from lblCRBxxOrdner, which stays empty until a language and a valid year
    ''' are chosen.
    ''' </summary>
    Private Function GesamtesJahrAufbereiten_Ordner_usw(ByRef Datenordner As String, ByRef Sprache As String, ByRef Versionsjahr As Integer) As Boolean

        ' Verzeichnisse
        Datenordner = lblCRBxxOrdner.Text.Trim

        ' Datenordner
        If String.IsNullOrEmpty(Datenordner) Then
            MsgBox("Es muss ein Datenordner angegeben werden.", MsgBoxStyle.Exclamation)
            Return False

        End If
        If Directory.Exists(Datenordner) = False Then
            MsgBox("Folgender Datenordner muss vorhanden sein:" & vbCrLf &
                   Datenordner, MsgBoxStyle.Critical)
            Return False
        End If


        ' Sprache
        If rbnCRBxxDe.Checked Then Sprache = "de"
        If rbnCRBxxFr.Checked Then Sprache = "fr"
        If rbnCRBxxIt.Checked Then Sprache = "it"
        If rbnCRBxxEn.Checked Then Sprache = "en"
        ' Sprache is set only when an option is checked; callers pass it in as Nothing, so no
        ' checked option ends here.
        If String.IsNullOrEmpty(Sprache) Then
            MsgBox("Keine gültige Sprache erkannt.", MsgBoxStyle.Exclamation)
            Return False
        End If

        ' Versionsjahr
        Dim Jahr As String
        Jahr = tbxCRBxxJahr.Text.Trim
        ' Val gives 0 for text that is not a number, which fails the 1989 to 2088 range.
        If Val(Jahr) < 1989 Or Val(Jahr) > 2088 Then
            MsgBox("Ungültiges Versionsjahr", MsgBoxStyle.Critical)
            Return False
        End If
        ' The Double from Val is rounded on conversion. For example, "2024.6" gives 2025, the same
        ' year the folder label was built from via Math.Round.
        Versionsjahr = Val(Jahr)

        Return True

    End Function

    ''' <summary>
    ''' Registers the customer with the online service and connects, using a "LANLAVIKOnline-Anmeldung"
    ''' subfolder of the data folder as both data and temp folder. Returns False after a message if
    ''' numbers are missing or either step fails.
    ''' </summary>
    Private Function GesamtesJahrAufbereiten_LANLAVIKOnlineAnmelden(ByVal Datenordner As String, ByRef Anmeldeordner As String) As Boolean

        Dim LANLAVIKOnline_KundenNr As String
        Dim LANLAVIKOnline_LizenzNr As String
        Dim ErgebnisInt As Integer

        LANLAVIKOnline_KundenNr = tbxCRBxxKundennummer.Text.Trim
        LANLAVIKOnline_LizenzNr = tbxCRBxxLizenznummer.Text.Trim
        ' Or evaluates both tests; a missing customer or licence number stops here before any
        ' folder is touched.
        If String.IsNullOrEmpty(LANLAVIKOnline_KundenNr) Or String.IsNullOrEmpty(LANLAVIKOnline_LizenzNr) Then
            MsgBox("Kundennummer und/oder Lizenznummer fehlt.", MsgBoxStyle.Exclamation)
            Return False
        End If

        Anmeldeordner = IO.Path.Combine(Datenordner, "LANLAVIKOnline-Anmeldung")
        ' An existing sign-in folder is emptied of its files (subfolders stay), so each
        ' registration starts without old files there.
        If Directory.Exists(Anmeldeordner) = False Then
            Directory.CreateDirectory(Anmeldeordner)
        Else
            Dim Dateien() As String = Directory.GetFiles(Anmeldeordner)
            For i As Integer = 0 To Dateien.Length - 1
                IO.File.Delete(Dateien(i))
            Next
            Dateien = Nothing
        End If


        LANLAVIKOnline.WorkstationID = WorkstationID
        LANLAVIKOnline.LANLAVIKFolder = Anmeldeordner
        LANLAVIKOnline.TempFolder = Anmeldeordner

        If LANLAVIKOnline.Customer_Register(LANLAVIKOnline_KundenNr, LANLAVIKOnline_LizenzNr, 1) <> 0 Then
            MsgBox(LANLAVIKOnline.ErrorText, MsgBoxStyle.Critical, LANLAVIKOnline.ErrorTitle)
            System.Diagnostics.Debugger.Break()
            Return False
        End If

        ' Connecting uses the same sign-in folder. A failure shows the raw result code, unlike a
        ' registration failure, which shows ErrorText and ErrorTitle.
        ErgebnisInt = LANLAVIKOnline_Connect(WorkstationID, Anmeldeordner)
        If ErgebnisInt <> 0 Then
            MsgBox("Fehler: " & ErgebnisInt.ToString & vbCrLf & "LANLAVIKOnline_Connect()")
            System.Diagnostics.Debugger.Break()
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Recomputes lblCRBxxOrdner whenever the year text or any language option changes. It first
    ''' clears the label and disables both BFZ buttons, so any invalid state leaves them that way.
    ''' Example: folder "X", year "2024" and French give "X\2024\fr"; the BFZ buttons are enabled
    ''' only for German.
    ''' </summary>
    Private Sub rbnCRBxxDe_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbxCRBxxJahr.TextChanged, rbnCRBxxEn.CheckedChanged, rbnCRBxxIt.CheckedChanged, rbnCRBxxFr.CheckedChanged, rbnCRBxxDe.CheckedChanged
        Dim Sprache As String
        Dim JahrZahl As Double
        Dim JahrInt As Integer
        Dim OrdnerDaten As String

        lblCRBxxOrdner.Text = Nothing
        btnCRBxxAufbereitenBFZ.Enabled = False
        btnCRBxxAufbereitenBFZabgleichen.Enabled = False

        ' Sprache
        Sprache = Nothing
        If rbnCRBxxDe.Checked Then Sprache = "de"
        If rbnCRBxxFr.Checked Then Sprache = "fr"
        If rbnCRBxxIt.Checked Then Sprache = "it"
        If rbnCRBxxEn.Checked Then Sprache = "en"
        If String.IsNullOrEmpty(Sprache) Then Return

        ' Versionsjahr
        JahrZahl = Math.Round(Val(tbxCRBxxJahr.Text.Trim))
        ' Rounding happens before the range check, so "2024.4" counts as 2024.
        If JahrZahl < 1989 Or JahrZahl > 2088 Then
            Return
        End If
        JahrInt = JahrZahl

        OrdnerDaten = tbxLANLAVIKOnlineFolder.Text.Trim
        OrdnerDaten = IO.Path.Combine(OrdnerDaten, JahrInt.ToString)
        OrdnerDaten = IO.Path.Combine(OrdnerDaten, Sprache)

        lblCRBxxOrdner.Text = OrdnerDaten

        If Sprache = "de" Then
            btnCRBxxAufbereitenBFZ.Enabled = True
            btnCRBxxAufbereitenBFZabgleichen.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Compares the licensed chapters with the chapter directory for the year and warns about each
    ''' listed chapter missing from the licence. It then downloads each licensed chapter and finally
    ''' the remaining files into "Alle Dateien". Only a failed directory download ends the step
    ''' early; other errors stop in the debugger or show a message, and processing continues.
    ''' </summary>
    Private Sub GesamtesJahrAufbereiten_NPK(ByVal Ordner As String, ByVal Sprache As String, ByVal Jahr As Integer, ByVal LANLAVIKOnline_Anmeldeordner As String)

        Dim NPKVerzeichnis() As Integer

        ' Haben wir Lizenz?
        Dim Kapitelnummern_in_Lizenz() As Integer
        ' The licence list may be Nothing; the code below treats that as no licensed chapters, so
        ' every directory entry is then warned about.
        Kapitelnummern_in_Lizenz = AlleKapitelnummernInLizenz(LANLAVIKOnline_Anmeldeordner, Sprache, Jahr)

        ' NPK-Verzeichnis hereinladen
        If LANLAVIKOnline.Download_NPKKapitelVerzeichnis(Sprache, Jahr, Ordner, True) <> 0 Then
            MsgBox(LANLAVIKOnline.ErrorText, MsgBoxStyle.Critical, LANLAVIKOnline.ErrorTitle)
            System.Diagnostics.Debugger.Break()
            Return
        End If
        NPKVerzeichnis = LANLAVIKOnline.Liste_NPKKapitel_in_Verzeichnis

        ' Example: directory {111, 112} and licence {111} give one warning, about 112. The
        ' downloads below follow the licence list, not the directory.
        For Each Kapitelnummer As Integer In NPKVerzeichnis
            Dim LizenzhabeIch As Boolean = False
            If Not (Kapitelnummern_in_Lizenz Is Nothing) Then
                For i = 0 To Kapitelnummern_in_Lizenz.Length - 1
                    If Kapitelnummern_in_Lizenz(i) = Kapitelnummer Then
                        LizenzhabeIch = True
                        Exit For
                    End If
                Next
            End If
            If Not LizenzhabeIch Then
                MsgBox("Ich habe offensichtlich die Lizenz für folgendes Kapitel nicht:" & vbCrLf &
                       Kapitelnummer.ToString & " " & Sprache & " " & Jahr.ToString, MsgBoxStyle.Critical, "Lizenz LANLAVIK-Online")
                System.Diagnostics.Debugger.Break()
            End If
        Next


        ' Jedes Kapitel ...
        If (Not (Kapitelnummern_in_Lizenz Is Nothing)) AndAlso Kapitelnummern_in_Lizenz.Length > 0 Then
            For ii As Integer = 0 To Kapitelnummern_in_Lizenz.Length - 1

                lblFortschritt.Text = "Installiert Kapitel:  " & Kapitelnummern_in_Lizenz(ii).ToString & ", Versionsjahr: " & Jahr.ToString
                lblFortschritt.Refresh()

                ' A failed chapter stops only in the debugger; the loop goes on with the next
                ' chapter.
                If LANLAVIKOnline.Download_NPKKapitel(Kapitelnummern_in_Lizenz(ii), Sprache, Jahr, Ordner, True) <> 0 Then
                    System.Diagnostics.Debugger.Break()
                End If
            Next
        End If

        ' Alle übrigen Dateien herunterladen
        lblFortschritt.Text = "Download übriger Dateien"
        lblFortschritt.Refresh()

        If LANLAVIKOnline.Download_AllFilesOldStyle(Sprache, Jahr, Ordner, "Alle Dateien") <> 0 Then
            MsgBox(LANLAVIKOnline.ErrorText, MsgBoxStyle.Critical, LANLAVIKOnline.ErrorTitle)
            System.Diagnostics.Debugger.Break()
        End If

        lblFortschritt.Text = ""
        lblFortschritt.Refresh()

    End Sub

    Private Sub btnCRBxxAufbereitenPRD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCRBxxAufbereitenPRD.Click
        Try

            Dim Datenordner As String = Nothing
            Dim Sprache As String = Nothing
            Dim Versionsjahr As Integer = 0

            If GesamtesJahrAufbereiten_Ordner_usw(Datenordner, Sprache, Versionsjahr) = False Then Return
            ' GesamtesJahrAufbereiten_PRD returns True when it stopped early, so the success
            ' message is shown only after both files were saved. Any exception ends in the general
            ' error message.
            If GesamtesJahrAufbereiten_PRD(Datenordner, Sprache, Versionsjahr) = True Then Return

            MsgBox("Die Aufbereitung der PRD-Datei ist fertig.", MsgBoxStyle.Information)

        Catch ex As Exception
            MsgBox("Fehler beim Aufbereiten aufgetreten.", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when it stopped early and False on success. It stops early after a message, or
    ''' silently when "Alle Dateien" is missing. The same PRD content is saved twice into CC1, under
    ''' an _fprd and a _pr name, each with a text copy in the data folder when ProgramWithDialogue
    ''' is set.
    ''' </summary>
    Private Function GesamtesJahrAufbereiten_PRD(ByVal Ordner As String, ByVal Sprache As String, ByVal Jahr As Integer) As Boolean
        Dim OrdnerPRD As String
        OrdnerPRD = IO.Path.Combine(Ordner, "Alle Dateien")
        If IO.Directory.Exists(OrdnerPRD) = False Then
            System.Diagnostics.Debugger.Break()
            Return True
        End If

        Dim DateiPRD2510 As String
        Dim DateiPRD2520 As String
        Dim DateiPRD2550 As String

        ' Pfad der Dateien
        DateiPRD2510 = IO.Path.Combine(OrdnerPRD, "PRD2510")
        DateiPRD2520 = IO.Path.Combine(OrdnerPRD, "PRD2520")
        DateiPRD2550 = IO.Path.Combine(OrdnerPRD, "PRD2550")

        ' PRD erstellen
        Dim ContentPRD As Object
        ContentPRD = PRDFile_createContent(DateiPRD2510, DateiPRD2520, DateiPRD2550)
        ' Nothing from PRDFile_createContent, meaning PRD2510 or PRD2520 is missing or empty in
        ' "Alle Dateien", ends the step here.
        If String.IsNullOrEmpty(ContentPRD) Then
            MsgBox("Fehler beim Erstellen der PRD-Datei.")
            System.Diagnostics.Debugger.Break()
            Return True
        End If

        Dim PRD_TargetFilename_fprd As String
        Dim PRD_TargetFilepath_fprd As String
        ' {0} is Jahr Mod 100 with no zero padding, so 2024 gives "LANLAVIK24de_fprd.cc1" but 2005
        ' gives "LANLAVIK5de_fprd.cc1". btnPRD2510 formats the year with "00" instead.
        PRD_TargetFilename_fprd = String.Format("LANLAVIK{0}{1}_fprd.cc1", Jahr Mod 100, Sprache)
        ' ".bin" is appended after ".cc1", so the file on disk is e.g. "LANLAVIK24de_fprd.cc1.bin".
        ' This assumes the CC1 folder exists, which btnCRBxxAufbereiten creates.
        PRD_TargetFilepath_fprd = IO.Path.Combine(IO.Path.Combine(Ordner, "CC1"), PRD_TargetFilename_fprd & ".bin")

        Dim clsFC As New clsLANLAVIKFileCatalogue
        If clsFC.LANLAVIKFileCat_Save(PRD_TargetFilepath_fprd, ContentPRD) <> 0 Then
            MsgBox("Fehler beim Speichern der PRD-Datei.")
            System.Diagnostics.Debugger.Break()
            Return True
        End If

        If My.Application.ProgramWithDialogue Then
            ' Zu Testzwecken: (txt)-Datei erstellen
            Dim PRD2_TargetFilepath As String
            ' The text copy goes into the data folder, not CC1, e.g.
            ' "(txt)LANLAVIK24de_fprd.cc1.txt".
            PRD2_TargetFilepath = IO.Path.Combine(Ordner, "(txt)" & PRD_TargetFilename_fprd & ".txt")

            Dim NewContentPRD As Object
            NewContentPRD = ContentPRD.Replace(vbLf, vbCrLf)
            IO.File.WriteAllText(PRD2_TargetFilepath, NewContentPRD)
        End If

        Dim PRD_TargetFilename_pr As String
        Dim PRD_TargetFilepath_pr As String
        ' Same unpadded year and language as the _fprd name: 2024 and "fr" give
        ' "LANLAVIK24fr_pr.cc1.bin" in CC1. Sprache arrives lowercase from
        ' GesamtesJahrAufbereiten_Ordner_usw, so no ToLower is applied here.
        PRD_TargetFilename_pr = String.Format("LANLAVIK{0}{1}_pr.cc1", Jahr Mod 100, Sprache)
        PRD_TargetFilepath_pr = IO.Path.Combine(IO.Path.Combine(Ordner, "CC1"), PRD_TargetFilename_pr & ".bin")

        If clsFC.LANLAVIKFileCat_Save(PRD_TargetFilepath_pr, ContentPRD) <> 0 Then
            MsgBox("Fehler beim Speichern der PRD-Datei.")
            System.Diagnostics.Debugger.Break()
            Return True
        End If

        If My.Application.ProgramWithDialogue Then
            ' Zu Testzwecken: (txt)-Datei erstellen
            Dim PRD2_TargetFilepath As String
            PRD2_TargetFilepath = IO.Path.Combine(Ordner, "(txt)" & PRD_TargetFilename_pr & ".txt")

            Dim NewContentPRD As Object
            NewContentPRD = ContentPRD.Replace(vbLf, vbCrLf)
            IO.File.WriteAllText(PRD2_TargetFilepath, NewContentPRD)
        End If

        Return False

    End Function

End Class
