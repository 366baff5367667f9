' Prepares a year's LANLAVIK data: builds a sorted keyword register from the NPK chapter files,
' packs the BHB2520 link file, downloads and rechecks the drawings referenced by chapter
' positions, reads licensed chapter numbers, and repacks .cc1.bin files as zip archives. Each
' preparation button gets Ordner, Sprache and Jahr from GesamtesJahrAufbereiten_Ordner_usw, then
' calls a worker that returns True on error, so the success message appears only on False. Chapter
' data is read and written through clsLANLAVIKFileCatalogue and packed with vbxCabFile. Progress
' labels are refreshed after each change because the loops run on the UI thread.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub btnCRBxxAufbereitenNSR_Click(sender As Object, e As EventArgs) Handles btnCRBxxAufbereitenNSR.Click

        ' Any exception from the helper or the worker ends here in one generic message; the
        ' exception text is not shown.
        Try
            Dim Ordner As String = Nothing
            Dim Sprache As String = Nothing
            ' Nothing on an Integer is 0; the three values are only used once
            ' GesamtesJahrAufbereiten_Ordner_usw has returned True.
            Dim Jahr As Integer = Nothing

            If Not GesamtesJahrAufbereiten_Ordner_usw(Ordner, Sprache, Jahr) Then
                Exit Sub
            End If

            ' The worker returns True for failure, so True here skips the completion message.
            If GesamtesJahrAufbereiten_NSR(Ordner, Sprache, Jahr) Then
                Exit Sub
            End If

            MsgBox("Die Aufbereitung der NPK-Stichwortregister ist fertig.", MsgBoxStyle.Information)

        Catch ex As Exception
            MsgBox("Fehler beim Aufbereiten aufgetreten.", MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Produces two files from the same register text: the LF-separated text saved through the
    ''' catalogue class as _fnsr.cc1.bin, and a CRLF text copy in Ordner that vbxCabFile packs into
    ''' _nsr.cc1.bin. Returns True on error, False on success.
    ''' </summary>
    Private Function GesamtesJahrAufbereiten_NSR(Ordner As String, Sprache As String, Jahr As Integer) As Boolean
        'True = Fehler
        '-------------

        Dim CC1_Folder As String = Path.Combine(Ordner, "CC1")

        ' Nothing from the content builder (missing _csd file or no chapter files) and an empty
        ' result are both treated as failure.
        Dim NSRfiledata As String = GesamtesJahrAufbereiten_NSR_FileContent(CC1_Folder, Sprache, Jahr)
        If String.IsNullOrEmpty(NSRfiledata) Then
            MsgBox("Fehler beim Erstellen der NPK-Stichwortverzeichnis-Datei.")
            Debugger.Break()
            Return True
        End If

        ' Jahr Mod 100 keeps the last two digits, e.g. 2017 gives "LANLAVIK17" plus Sprache plus
        ' "_fnsr.cc1".
        Dim fNSRname As String = String.Format("LANLAVIK{0}{1}_fnsr.cc1", Jahr Mod 100, Sprache)
        Dim NSRfilename_bin As String = Path.Combine(CC1_Folder, fNSRname & ".bin")
        Dim CRBfileCat As New clsLANLAVIKFileCatalogue
        ' A True result from LANLAVIKFileCat_Save is treated as failure, matching the error
        ' convention used throughout this file.
        If CRBfileCat.LANLAVIKFileCat_Save(NSRfilename_bin, NSRfiledata) Then
            MsgBox("Fehler beim Speichern der NSR-Datei.")
            Debugger.Break()
            Return True
        End If

        ' The (txt) copy of the fnsr content is only written when ProgramWithDialogue is set; LF
        ' becomes CRLF so it reads as ordinary Windows text.
        If My.Application.ProgramWithDialogue Then
            Dim Text_CRLF As String = NSRfiledata.Replace(vbLf, vbCrLf)
            File.WriteAllText(Path.Combine(Ordner, "(txt)" & fNSRname & ".txt"), Text_CRLF)
        End If

        Dim NSRfiledata_CRLF As String = NSRfiledata.Replace(vbLf, vbCrLf)

        Dim NSRname As String = String.Format("LANLAVIK{0}{1}_nsr.cc1", Jahr Mod 100, Sprache)
        Dim NSRfilename_txt As String = Path.Combine(Ordner, "(txt)" & NSRname & ".txt")

        ' The variable is reused for the _nsr target; the _fnsr file at the earlier path is
        ' already saved.
        NSRfilename_bin = Path.Combine(CC1_Folder, NSRname & ".bin")

        ' The text file must exist before MakeCab_WithOneFile runs because it is the single file
        ' packed into the cab.
        System.IO.File.WriteAllText(NSRfilename_txt, NSRfiledata_CRLF) 'Die Funktion File.WriteAllText(...) schreibt ohne Byte-order mark (Das ist OK)

        Dim cab As New vbxCabFile
        cab.MakeCab_WithOneFile(NSRfilename_bin, NSRfilename_txt)

        Return False 'kein Fehler

    End Function

    ''' <summary>
    ''' Returns the register text, or Nothing when the _csd file or all _ws??? chapter files are
    ''' missing. Each line has three tab-separated fields: a three-digit group, subgroup or chapter
    ''' number; a second key (empty for groups, a space plus the two-digit edition year for a
    ''' chapter, one digit for a heading, three digits for a position); and the text. Lines are
    ''' sorted and joined with LF, with a trailing LF.
    ''' </summary>
    Private Function GesamtesJahrAufbereiten_NSR_FileContent(OrdnerCC1 As String, Sprache As String, Jahr As Integer) As String
        'KG20 Baukonstruktionen
        'KG21 Rohbau
        'UG211 ...

        Dim csdFilename As String = Path.Combine(OrdnerCC1, String.Format("LANLAVIK{0}{1}_csd.cc1.bin", Jahr Mod 100, Sprache))
        If Not File.Exists(csdFilename) Then
            MsgBox("Die folgende Datei ist nicht vorhanden:" & vbCrLf & csdFilename, MsgBoxStyle.Exclamation)
            Return Nothing
        End If

        ' The ? wildcards match the chapter part of the name; for Jahr 2017 the pattern is
        ' LANLAVIK17, Sprache, then _ws???.cc1.bin.
        Dim Wildcard As String = String.Format("LANLAVIK{0}{1}_ws???.cc1.bin", Jahr Mod 100, Sprache)
        Dim NPK_files() As String = Directory.GetFiles(OrdnerCC1, Wildcard)
        If NPK_files.Length < 1 Then
            Return Nothing 'Gibt es evtl. bei einfachen Dateien
        End If

        Dim sb As New Text.StringBuilder
        Dim i As Integer

        Dim CRBfileCat As New clsLANLAVIKFileCatalogue


        'Erst die Kapitelgruppieren verarbeiten:
        Dim csdText As String = CRBfileCat.LANLAVIKFileCat_Load(csdFilename)
        Dim NPKKV As New clsNPKKV
        ' A failed parse only breaks into an attached debugger; processing continues with whatever
        ' NPKKV.Dok then holds.
        If Not NPKKV.Dok_set_String(csdText) Then Debugger.Break()

        With NPKKV.Dok.Body.Gliederungen
            Dim iG As Integer = Nothing
            For i = 0 To .Gliederung.Length - 1
                With .Gliederung(i)
                    iG = .Nummer
                    ' Line feeds inside a text become Chr(160) so each entry stays on one line of
                    ' the LF-separated output.
                    Dim Bezeichnung As String = Replace(.Text, vbLf, Chr(160))
                    ' D3 pads to three digits, e.g. 21 gives "021", so the final string sort
                    ' orders numbers up to 999 by their value.
                    sb.AppendLine(iG.ToString("D3") & vbTab & vbTab & Bezeichnung)

                    For ii = 0 To .UnterGliederung.Length - 1
                        With .UnterGliederung(ii)
                            iG = .Nummer
                            Dim BezeichnungUG As String = Replace(.Text, vbLf, Chr(160))
                            sb.AppendLine(iG.ToString("D3") & vbTab & vbTab & BezeichnungUG)
                        End With
                    Next
                End With
            Next
        End With


        For Each NPKKFilename As String In NPK_files

            ' The label shows the current file name; Refresh repaints it at once because the loop
            ' never yields to the message loop.
            lblFortschritt.Text = Path.GetFileName(NPKKFilename)
            lblFortschritt.Refresh()


            Dim NPKKText As String = CRBfileCat.LANLAVIKFileCat_Load(NPKKFilename)
            Dim NPKK As New clsNPKK

            If Not NPKK.Dok_set_String(NPKKText) Then Debugger.Break()

            Dim iK As Integer
            With NPKK.Dok.Head.Kapitel
                iK = .Nummer
                Dim Titel As String = .Titel
                ' Ausgabejahr goes through CInt, so a non-numeric value throws and reaches the
                ' button's Catch; 2017 gives 17, written as "17".
                Dim K = CInt(.Ausgabejahr) Mod 100
                Dim Kapitel_Titel As String = Replace(Titel, vbLf, Chr(160))
                sb.AppendLine(iK.ToString("D3") & vbTab & " " & K.ToString("D2") & vbTab & Kapitel_Titel)
            End With

            With NPKK.Dok.Body
                For i = 0 To .Position.Length - 1
                    With .Position(i)
                        Dim Suchtitel As String = .Suchtitel

                        ' Only whole positions are kept: for Nummer 123450 Mod 1000 is 450, so it
                        ' is skipped; 123000 becomes the line chapter, tab, "123", tab, Suchtitel.
                        If .Nummer Mod 1000 = 0 Then 'Pos oder H (Zehnerstellen und höher von Detail-Positionen ausfiltern)

                            ' A multiple of 100000 also yields a heading: Nummer 200000 adds a
                            ' line with the single digit 2 and the heading text before its own
                            ' position line "200".
                            If .Nummer Mod 100000 = 0 Then
                                Dim Ueberschrift As String = Replace(.Text, vbLf, Chr(160))
                                ' InStr is one-based, so for "Title" followed by Chr(160) and 30
                                ' dashes it returns 6, and Substring(0, 5) keeps "Title".
                                Dim Pos_PlZeichen As Integer = InStr(Ueberschrift, Chr(160) & New String("-"c, 30))
                                If Pos_PlZeichen > 0 Then
                                    Ueberschrift = Ueberschrift.Substring(0, Pos_PlZeichen - 1) 'Graue Zellen wurden schon früher mit "-----" aufgefüllt, dies wieder wegnehmen
                                End If
                                sb.AppendLine(iK.ToString("D3") & vbTab & (.Nummer \ 100000).ToString("D1") & vbTab & Ueberschrift)

                            End If

                            sb.AppendLine(iK.ToString("D3") & vbTab & (.Nummer \ 1000).ToString("D3") & vbTab & Suchtitel)
                        End If
                    End With
                Next
            End With

        Next

        lblFortschritt.Text = ""
        lblFortschritt.Refresh()

        ' Removing the final newline keeps Split from producing an empty last element that would
        ' sort to the front; the builder is not empty here because every chapter file adds a line.
        sb.Remove(sb.Length - Environment.NewLine.Length, Environment.NewLine.Length) 'letzen Zeilenumbruch wegnehmen


        'Sortieren:
        Dim inSorted() As String = Split(sb.ToString, Environment.NewLine)
        ' Array.Sort uses the default string comparison of whole lines, so lines group by their
        ' leading three-digit number.
        Array.Sort(inSorted)
        ' The lines are joined with LF rather than the CRLF used while building, and one final LF
        ' is appended.
        Dim NSR As String = Join(inSorted, vbLf) & vbLf

        Return NSR


    End Function

    Private Sub btnCRBxxAufbereitenVerbBKP_Click(sender As Object, e As EventArgs) Handles btnCRBxxAufbereitenVerbBKP.Click

        Try
            Dim Ordner As String = Nothing
            Dim Sprache As String = Nothing
            Dim Jahr As Integer = Nothing

            If Not GesamtesJahrAufbereiten_Ordner_usw(Ordner, Sprache, Jahr) Then
                Exit Sub
            End If

            If GesamtesJahrAufbereiten_VerbBKP(Ordner, Sprache, Jahr) Then
                Exit Sub
            End If

            MsgBox("Die Aufbereitung der Verbindungsdatei NPK zu BKP ist fertig.", MsgBoxStyle.Information)

        Catch ex As Exception
            MsgBox("Fehler beim Aufbereiten aufgetreten.", MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Takes the BHB2520 source from the Alle Dateien folder into two outputs: its LF-normalized
    ''' text saved through the catalogue class as _fvnb.cc1.bin, and the unchanged file packed with
    ''' vbxCabFile as _vnb.cc1.bin. Returns True on error.
    ''' </summary>
    Private Function GesamtesJahrAufbereiten_VerbBKP(Ordner As String, Sprache As String, Jahr As Integer) As Boolean
        'True = Fehler
        '-------------

        Dim Folder_Alle_Dateien As String = Path.Combine(Ordner, "Alle Dateien")
        If Not Directory.Exists(Folder_Alle_Dateien) Then
            'Dieser Ordner soll mit den Originaldateien existieren.
            Debugger.Break()
            Return True
        End If

        Dim Filename_source As String = Path.Combine(Folder_Alle_Dateien, "BHB2520")
        If Not File.Exists(Filename_source) Then
            MsgBox("Die folgende Datei muss vorhanden sein:" & vbCrLf & Filename_source, MsgBoxStyle.Critical)
            Return True
        End If
        ' Decoding with code page 850 turns the source bytes into text; the optional text copy
        ' below is read with the same encoding.
        Dim BHB2520_data As String = File.ReadAllText(Filename_source, System.Text.Encoding.GetEncoding(850)) 'CodePage = 850 (deutsch)
        BHB2520_data = BHB2520_data.Replace(vbCrLf, vbLf)

        ' {0:D2} pads the year, so 2005 gives LANLAVIK05; the NSR names use plain {0} and would
        ' give LANLAVIK5.
        Dim fVNBname As String = String.Format("LANLAVIK{0:D2}{1}_fvnb.cc1", Jahr Mod 100, Sprache)
        Dim Filename_dest As String = Path.Combine(Path.Combine(Ordner, "CC1"), fVNBname & ".bin")

        Dim CRBfileCat As New clsLANLAVIKFileCatalogue
        If CRBfileCat.LANLAVIKFileCat_Save(Filename_dest, BHB2520_data) Then
            MsgBox("Fehler beim Speichern der VNB-Datei.")
            Debugger.Break()
            Return True
        End If

        If My.Application.ProgramWithDialogue Then
            Dim Text_CRLF As String = BHB2520_data.Replace(vbLf, vbCrLf)
            File.WriteAllText(Path.Combine(Ordner, "(txt)" & fVNBname & ".txt"), Text_CRLF)
        End If


        Dim VNBname As String = String.Format("LANLAVIK{0:D2}{1}_vnb.cc1", Jahr Mod 100, Sprache)
        Dim Filename_dest2 As String = Path.Combine(Path.Combine(Ordner, "CC1"), VNBname & ".bin")

        Dim cab As New vbxCabFile
        ' The cab receives the original source file, not the normalized text, so its line ends
        ' stay as in BHB2520.
        cab.MakeCab_WithOneFile(Filename_dest2, Filename_source)

        If My.Application.ProgramWithDialogue Then
            Dim Filename_dest2_txt As String = Path.Combine(Ordner, "(txt)" & VNBname & ".txt")
            ' The copy is read again from the source, so it keeps the original CRLF line ends;
            ' WriteAllText stores it as UTF-8 without byte order mark.
            Dim BHB2520_text As String = File.ReadAllText(Filename_source, System.Text.Encoding.GetEncoding(850))
            File.WriteAllText(Filename_dest2_txt, BHB2520_text)
        End If
        Return False 'kein Fehler

    End Function

    Private Sub btnCRBxxAufbereitenBFZ_Click(sender As Object, e As EventArgs) Handles btnCRBxxAufbereitenBFZ.Click

        Try
            Dim Ordner As String = Nothing
            Dim Sprache As String = Nothing
            Dim Jahr As Integer = Nothing

            If Not GesamtesJahrAufbereiten_Ordner_usw(Ordner, Sprache, Jahr) Then
                Exit Sub
            End If

            lblFortschritt.Text = "LANLAVIK Online Anmeldung"
            lblFortschritt.Refresh()

            'LANLAVIK Online Anmeldung:
            Dim LANLAVIKOnline_Anmeldeordner As String = Nothing
            ' A False login result ends the handler before any drawing is collected.
            If Not GesamtesJahrAufbereiten_LANLAVIKOnlineAnmelden(Ordner, LANLAVIKOnline_Anmeldeordner) Then
                Exit Sub
            End If


            ' alleBFZ stays False here, so only drawings referenced by chapter positions are
            ' downloaded.
            If GesamtesJahrAufbereiten_BFZ(Ordner, Sprache, Jahr) Then Exit Sub

            lblFortschritt.Text = ""
            lblFortschritt.Refresh()

            MsgBox("Die Aufbereitung (Download) der Blickfangzeichnungen ist fertig.", MsgBoxStyle.Information)

        Catch ex As Exception
            MsgBox("Fehler beim Aufbereiten aufgetreten.", MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Collects the distinct drawing IDs referenced by positions of all chapter files, asks for
    ''' confirmation and calls Download_Blickfangzeichnung for each into a new Drawings folder. With
    ''' alleBFZ the list becomes every ID from 1 to the largest found. Returns True on error, when
    ''' no drawings exist and when the user declines.
    ''' </summary>
    Private Function GesamtesJahrAufbereiten_BFZ(Ordner As String, Sprache As String, Jahr As Integer, Optional alleBFZ As Boolean = False) As Boolean
        'True = Fehler
        '-------------

        '-----------------------------
        'Sicherheitsabfragen:
        Dim Folder_CC1 As String = Path.Combine(Ordner, "CC1")
        If Not Directory.Exists(Folder_CC1) Then
            MsgBox("Folgender Ordner (mit den NPK-Kapiteldaten) existiert nicht:" & vbCrLf & Folder_CC1, MsgBoxStyle.Critical)
            Return True
        End If
        Dim Folder_Drawings As String = Path.Combine(Ordner, "Drawings")
        Dim Folder_Drawings_New As String = Path.Combine(Ordner, "Drawings_New")
        ' Both folders must be absent, so the download never writes into an existing drawing set;
        ' Drawings_New is the output of GesamtesJahrAufbereiten_BFZabgleichen.
        If Directory.Exists(Folder_Drawings) Or Directory.Exists(Folder_Drawings_New) Then
            MsgBox("Folgende Ordner (mit den Blickfangzeichnungen) dürfen nicht existieren:" & vbCrLf & Folder_Drawings & vbCrLf & Folder_Drawings_New, MsgBoxStyle.Critical)
            Return True
        End If

        '-----------------------------
        'Alle NPK Kapitel durchsuchen:
        Dim WildcardNPKK As String = String.Format("LANLAVIK{0}{1}_ws???.cc1.bin", Jahr Mod 100, Sprache)
        Dim NPK_files() As String = Directory.GetFiles(Folder_CC1, WildcardNPKK)
        If NPK_files.Length < 1 Then
            MsgBox("Es existieren keine NPK-Kapiteldateien in folgendem Ordner:" & vbCrLf & Folder_CC1, MsgBoxStyle.Critical)
            Return True
        End If

        ' Drawings_IDs_UpperBound is the count of filled entries, not an upper index; the array
        ' grows by one slot per new ID with ReDim Preserve.
        Dim Drawings_IDs() As Integer = Nothing
        Dim Drawings_IDs_UpperBound As Integer = 0


        Dim CRBfileCat As New clsLANLAVIKFileCatalogue

        For Each NPKKFilename As String In NPK_files

            lblFortschritt.Text = Path.GetFileName(NPKKFilename)
            lblFortschritt.Refresh()


            Dim xData As String = CRBfileCat.LANLAVIKFileCat_Load(NPKKFilename)
            Dim NPKK As New clsNPKK
            If Not NPKK.Dok_set_String(xData) Then
                Debugger.Break()
            End If


            For i = 0 To NPKK.Dok.Body.Position.Length - 1
                If Not String.IsNullOrEmpty(NPKK.Dok.Body.Position(i).DrawingID) Then
                    ' DrawingID is a string converted implicitly to Integer, so a non-numeric
                    ' value throws and ends the run in the handler's Catch.
                    Dim ID As Integer = NPKK.Dok.Body.Position(i).DrawingID

                    Dim bFound As Boolean = False
                    ' A linear search over the IDs collected so far keeps each ID once; the cost
                    ' grows with the square of the number of distinct drawings.
                    For ii = 0 To Drawings_IDs_UpperBound - 1
                        If Drawings_IDs(ii) = ID Then
                            bFound = True
                            Exit For
                        End If
                    Next

                    If Not bFound Then
                        ReDim Preserve Drawings_IDs(Drawings_IDs_UpperBound)
                        Drawings_IDs(Drawings_IDs_UpperBound) = ID
                        Drawings_IDs_UpperBound += 1
                    End If
                End If
            Next
        Next

        lblFortschritt.Text = ""
        lblFortschritt.Refresh()

        If Drawings_IDs_UpperBound = 0 Then
            MsgBox("Es sind keine Blickfangzeichnungen in den NPK-Kapiteln gefunden worden.", MsgBoxStyle.Information)
            Return True
        End If


        ' For IDs {3, 7} the result is 1 through 7 and a count of 7, including IDs that no chapter
        ' references.
        If alleBFZ Then
            Dim UpperBound As Integer = 0
            For i = 0 To Drawings_IDs_UpperBound - 1
                If Drawings_IDs(i) > UpperBound Then
                    UpperBound = Drawings_IDs(i)
                End If
            Next
            Drawings_IDs_UpperBound = UpperBound

            ' ReDim without Preserve discards the collected IDs; the loop below refills every
            ' slot.
            ReDim Drawings_IDs(Drawings_IDs_UpperBound - 1) 'ev. bereits vorhandenes ReDim Preserve Drawings_IDs(Drawings_IDs_UpperBound) rückgängig machen ...
            For i = 0 To Drawings_IDs_UpperBound - 1
                Drawings_IDs(i) = 1 + i
            Next
        End If


        'Nachfragen, ob so OK:
        Dim msg1 = String.Format("Es sind {0} Blickfangzeichnungen gefunden worden.", Drawings_IDs_UpperBound)
        Dim msg2 As String = "Sollen diese Blickfangzeichnungen jetzt heruntergeladen werden?"
        ' DefaultButton2 makes No the default, so pressing Enter cancels; any answer but Yes
        ' returns True like an error.
        If MsgBox(msg1 & vbCrLf & vbCrLf & msg2, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) <> MsgBoxResult.Yes Then
            Return True
        End If

        Directory.CreateDirectory(Folder_Drawings)

        For i = 0 To Drawings_IDs_UpperBound - 1
            lblFortschritt.Text = String.Format("{0} / {1}", 1 + i, Drawings_IDs_UpperBound)
            lblFortschritt.Refresh()
            ' D5 pads to five digits, e.g. 42 gives "00042".
            Dim ID As String = Drawings_IDs(i).ToString("D5")
            LANLAVIKOnline.Download_Blickfangzeichnung(ID, Folder_Drawings)
        Next

        lblFortschritt.Text = ""
        lblFortschritt.Refresh()

        Return False 'kein Fehler

    End Function

    Private Sub btnCRBxxAufbereitenBFZabgleichen_Click(sender As Object, e As EventArgs) Handles btnCRBxxAufbereitenBFZabgleichen.Click

        Try
            Dim Ordner As String = Nothing
            Dim Sprache As String = Nothing
            Dim Jahr As Integer = Nothing

            If Not GesamtesJahrAufbereiten_Ordner_usw(Ordner, Sprache, Jahr) Then
                Exit Sub
            End If

            If GesamtesJahrAufbereiten_BFZabgleichen(Ordner, Sprache, Jahr) Then Exit Sub

            lblFortschritt.Text = ""
            lblFortschritt.Refresh()

            MsgBox("Der Abgleich der Blickfangzeichnungen ist fertig.", MsgBoxStyle.Information)

        Catch ex As Exception
            MsgBox("Fehler beim Abgleich der Blickfangzeichnungen.", MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Downloads each drawing again from My.Settings.BFZ_BaseAddress plus its file name and
    ''' compares it byte by byte with the local copy; every file that differs, has another length,
    ''' or could not be fetched or read is copied into Drawings_New. Returns True when Drawings is
    ''' missing, Drawings_New already exists or no drawings are present.
    ''' </summary>
    Private Function GesamtesJahrAufbereiten_BFZabgleichen(Ordner As String, Sprache As String, Jahr As Integer) As Boolean
        'True = Fehler
        '-------------

        '-----------------------------
        'Sicherheitsabfragen:
        Dim Folder_Drawings As String = Path.Combine(Ordner, "Drawings")
        Dim Folder_Drawings_New As String = Path.Combine(Ordner, "Drawings_New")
        If Not Directory.Exists(Folder_Drawings) Then
            MsgBox("Folgender Ordner (mit den Blickfangzeichnungen) existiert nicht:" & vbCrLf & Folder_Drawings, MsgBoxStyle.Critical)
            Return True
        End If
        If Directory.Exists(Folder_Drawings_New) Then
            MsgBox("Folgender Ordner darf nicht existieren:" & vbCrLf & Folder_Drawings_New, MsgBoxStyle.Critical)
            Return True
        End If

        Dim BFZ_files_downloaded() As String = Directory.GetFiles(Folder_Drawings, "welnonex?????.jpg.bin")
        If BFZ_files_downloaded.Length = 0 Then
            MsgBox("Es sind keine Blickfangzeichnungen vorhanden.", MsgBoxStyle.Exclamation)
            Return True
        End If

        '-----------------------------

        Dim WebClient1 As New System.Net.WebClient
        Directory.CreateDirectory(Folder_Drawings_New)
        Dim Anzahl As Integer = BFZ_files_downloaded.Length 'Dieselbe Menge an gefundenen Blickfangzeichnungen gibt es in den NPK-Kapitel:
        Dim Aktplatz As Integer = 0

        For Each Filename_BFZ As String In BFZ_files_downloaded
            Dim bNewOK As Boolean = False
            Dim BFZ_Name As String = Path.GetFileName(Filename_BFZ)
            Aktplatz += 1
            Dim msg1 As String = "  (" & Aktplatz.ToString & "/" & Anzahl.ToString & ")"
            lblFortschritt.Text = BFZ_Name & msg1
            lblFortschritt.Refresh()

            ' bNewOK becomes True only after both reads succeed, so an exception from either
            ' leaves it False and the file counts as changed.
            Try 'Es kann irgendein Fehler auftreten ...
                Dim BFZ_URL As String = My.Settings.BFZ_BaseAddress & BFZ_Name
                Dim BFZ_download As Byte() = WebClient1.DownloadData(BFZ_URL)
                Dim BFZ_lokal As Byte() = File.ReadAllBytes(Filename_BFZ)
                bNewOK = True
                If BFZ_download.Length = BFZ_lokal.Length Then
                    For i = 0 To BFZ_download.Length - 1
                        If BFZ_download(i) <> BFZ_lokal(i) Then
                            bNewOK = False
                            Exit For
                        End If
                    Next
                Else
                    bNewOK = False
                End If
            Catch ex As Exception
                bNewOK = False
            End Try

            If Not bNewOK Then
                Dim Filename_BFZ_New As String = Path.Combine(Folder_Drawings_New, BFZ_Name)
                ' File.Copy without overwrite cannot collide here: Drawings_New was absent at the
                ' start and each file name occurs once in the listing.
                File.Copy(Filename_BFZ, Filename_BFZ_New)
            End If

        Next

        lblFortschritt.Text = ""
        lblFortschritt.Refresh()

        Return False 'kein Fehler

    End Function

    ''' <summary>
    ''' Returns the distinct NPK chapter numbers licensed for Sprache and Jahr, read from
    ''' CRBlic_csd.cl1 after LANLAVIKOnline.Create_NPKLizenzierung, or Nothing on any failure or
    ''' when no line matches.
    ''' </summary>
    Private Function AlleKapitelnummernInLizenz(Ordner As String, Sprache As String, Jahr As Integer) As Integer()

        Dim Filename As String = Path.Combine(Ordner, "CRBlic_csd.cl1")  'NPKLizenzierung
        Try

            LANLAVIKOnline.WorkstationID = WorkstationID
            LANLAVIKOnline.LANLAVIKFolder = Ordner
            LANLAVIKOnline.TempFolder = Ordner
            ' A nonzero result from Create_NPKLizenzierung counts as failure.
            If LANLAVIKOnline.Create_NPKLizenzierung <> 0 Then
                Debugger.Break()
                Return Nothing 'Fehler
            End If
            Dim CRBfileLic As New clsLANLAVIKFileLicence
            Dim x As String = CRBfileLic.LANLAVIKFileLic_Load(Filename)
            If String.IsNullOrEmpty(x) Then
                Debugger.Break()
                Return Nothing 'Fehler
            End If
            Dim iArray() As Integer = Nothing
            Dim iAnz As Integer = 0

            Dim parts() As String = Split(x, vbLf)
            Dim i As Integer
            ' Starting at index 1 skips the first line of the licence text.
            For i = 1 To parts.Length - 1
                If Not String.IsNullOrEmpty(parts(i)) Then

                    ' Each line needs at least four tab-separated fields: catalogue, language,
                    ' year and number; a shorter line throws and the Catch returns Nothing.
                    Dim parts2() As String = Split(parts(i), vbTab)
                    Dim Katalog As String = parts2(0)
                    Dim SpradeDok As String = parts2(1)
                    ' Val returns 0 for an empty or non-numeric field.
                    Dim JahrDok As Integer = Val(parts2(2))
                    Dim Nummer As Integer = Val(parts2(3))

                    ' Nothing compares as 0, so a line without a year counts for the requested
                    ' Jahr; a line NPK, Sprache, empty year, 241 adds 241 for any Jahr.
                    If JahrDok = Nothing Then
                        '!Werden Daten ganzes Jahr ausgeliefert, die im Jahr vorhanden sind ...
                        JahrDok = Jahr
                    End If
                    If (Katalog = "NPK") And (SpradeDok = Sprache) And (JahrDok = Jahr) Then
                        ' The first number is stored without Array.Exists because iArray is still
                        ' Nothing then, which Array.Exists rejects with an exception.
                        If iAnz = 0 Then
                            iAnz = 1
                            ReDim Preserve iArray(iAnz - 1)
                            iArray(iAnz - 1) = Nummer
                        ElseIf Not Array.Exists(iArray, Function(wert) wert = Nummer) Then
                            iAnz += 1
                            ReDim Preserve iArray(iAnz - 1)
                            iArray(iAnz - 1) = Nummer
                        End If
                    End If
                End If
            Next

            If iAnz = 0 Then
                Return Nothing 'nicht vorhanden
            End If

            Return iArray

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Private Sub GroupBox3_Enter(sender As Object, e As EventArgs) Handles GroupBox3.Enter

    End Sub

    Private Sub tbxFolderLANLAVIKOnline_TextChanged(sender As Object, e As EventArgs) Handles tbxLANLAVIKOnlineFolder.TextChanged
        Dim Ordner As String = tbxLANLAVIKOnlineFolder.Text.Trim
        ' With the text D:\Daten the temp folder becomes D:\Daten\BauSL_ccz; an empty text gives
        ' just BauSL_ccz.
        Ordner = Path.Combine(Ordner, "BauSL_ccz")
        tbxCCZtempFolder.Text = Ordner
    End Sub

    Private Sub btnUmspeichernCC1CCZ_Click(sender As Object, e As EventArgs) Handles btnUmspeichernCC1CCZ.Click
        ' DefaultButton2 makes Cancel the default, and only Ok starts the conversion.
        Dim ret = MsgBox("Sollen alle LANLAVIK-Dateien mit der Endung '.cc1.bin' im Ordner umgespeichert werden?", MsgBoxStyle.OkCancel + MsgBoxStyle.Exclamation + MsgBoxStyle.DefaultButton2)
        If ret = MsgBoxResult.Ok Then
            Me.Cursor = Cursors.WaitCursor
            lblUmspeichernCC1CCZ_Fortschritt.Text = ""
            ' The folder comes from tbxCCZtempFolder, which tbxFolderLANLAVIKOnline_TextChanged
            ' keeps in step with the LANLAVIK online folder text.
            Umspeichern_CC1_CCZ(tbxCCZtempFolder.Text.Trim)
            Me.Cursor = Cursors.Default
            lblUmspeichernCC1CCZ_Fortschritt.Text = ""
            MsgBox("OK, Umspeicherung fertig.")
        End If
    End Sub

    Private Sub Umspeichern_CC1_CCZ(Ordner As String)

        Dim Files() As String = Directory.GetFiles(Ordner, "*.cc1.bin")
        ' Sorting makes the processing order, and so the progress label sequence, follow the file
        ' names.
        Array.Sort(Files)

        For Each Datei As String In Files
            lblUmspeichernCC1CCZ_Fortschritt.Text = Path.GetFileName(Datei)
            lblUmspeichernCC1CCZ_Fortschritt.Refresh()

            Umspeichern_CC1_CCZ_Datei(Datei)
        Next

    End Sub

    Private Sub Umspeichern_CC1_CCZ_Datei(Datei As String)

        Dim CRBfileCat As New clsLANLAVIKFileCatalogue
        Dim Inhalt As String = CRBfileCat.LANLAVIKFileCat_Load(Datei)

        ' Cutting the last 8 characters removes ".cc1.bin": abc.cc1.bin gives abc.ccz.bin as the
        ' archive and abc.cc1 as the entry name.
        Dim ZippedFilename As String = Datei.Substring(0, Datei.Length - 8) & ".ccz.bin"

        Dim EntryName As String = Datei.Substring(0, Datei.Length - 8) & ".cc1"
        EntryName = Path.GetFileName(EntryName)

        'Create the compressed file:
        Using oWriteStream As New FileStream(ZippedFilename, FileMode.CreateNew)
            Using ZipArch As System.IO.Compression.ZipArchive = New System.IO.Compression.ZipArchive(oWriteStream, System.IO.Compression.ZipArchiveMode.Create)
                Dim oEntry As System.IO.Compression.ZipArchiveEntry = ZipArch.CreateEntry(EntryName)
                ' StreamWriter writes the loaded text as UTF-8; the nested Using blocks flush the
                ' entry and finish the archive before the file stream closes.
                Using oStreamWriter As New StreamWriter(oEntry.Open())
                    oStreamWriter.Write(Inhalt)
                End Using
            End Using
        End Using

        ' The source is deleted only after every Using block has closed, so it is removed only
        ' once the archive was written without an exception.
        File.Delete(Datei)

    End Sub

    Private Sub btnBFZ_Click(sender As Object, e As EventArgs) Handles btnBFZ.Click
        BFZ_Downloaden()
    End Sub

    Private Sub btnBFZ_alle_Click(sender As Object, e As EventArgs) Handles btnBFZ_alle.Click
        BFZ_Downloaden(True) 'alle Blickfangzeichnungen
    End Sub

    Private Sub BFZ_Downloaden(Optional alleBFZ As Boolean = False)
        'nicht implementiert
        Debugger.Break()
    End Sub

End Class
