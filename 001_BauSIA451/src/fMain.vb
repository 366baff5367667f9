' Windows form that gathers a folder, file names and options for an exchange run, then performs
' one of four actions. On load it fills in default values. On click it reads which action and
' format are selected and rejects an exchange file whose extension does not match the format. It
' then builds full paths by joining the folder with each file name and deletes any old error file.
' Finally it either runs clsConvert in one of two directions or calls an import routine, writing
' that routine's feedback text to the error file and showing it on the form.
Imports System.IO

Public Class fMain
    Private Sub fMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        rbtnExport.Checked = True
        rbtn01S.Checked = True
        rbtnDokTypB.Checked = True

        ' Default folder. On click, every file name box is joined to this folder with
        ' Path.Combine.
        Dim Pfad As String = "C:\Users\Lorronia\AppData\Local\Valdalor\Bau\SIA451\"
        tbxPfad.Text = Pfad
        tbxPBXFDatei.Text = "sia451.pbxf"
        tbxAustauschdatei.Text = "sia451.01s"
        tbxAdressnummer.Text = Nothing
        tbxDMG.Text = "1-99"
        tbxSMEDatei.Text = "sme.txt"
        tbxKAGDatei.Text = "kag.txt"
        tbxEGLDatei.Text = "egl.txt"
        tbxFehlerdatei.Text = "error.txt"
    End Sub

    Private Sub btnAusführen_Click(sender As Object, e As EventArgs) Handles btnAusführen.Click
        Dim sPfad As String = tbxPfad.Text.Trim
        ' The checks run in order, so if more than one button were checked, the last match would
        ' win. A value of 0 means no action button is checked.
        Dim i_case As Integer = 0
        If rbtnExport.Checked Then i_case = 1
        If rbtnImport.Checked Then i_case = 2
        If rbtnImportAllePositionen.Checked Then i_case = 3
        If rbtnImportDetailmengen.Checked Then i_case = 4       'Detailmengen einlesen

        If i_case = 0 Then
            MsgBox("Funktion?", MsgBoxStyle.Critical)
            Exit Sub
        End If

        Dim Austauschformat As String = Nothing
        If rbtn01S.Checked Then Austauschformat = ".01S"
        If rbtnE1S.Checked Then Austauschformat = ".CRBX"

        ' The extension is upper-cased before comparing, so "sia451.01s" gives ".01S" and passes
        ' when rbtn01S is checked. With rbtnE1S checked, the same file is rejected here, before
        ' any file is touched.
        If (Path.GetExtension(tbxAustauschdatei.Text.Trim).ToUpper <> Austauschformat) Then
            MsgBox("Die Austauschdatei hat eine falsche Dateiendung.", MsgBoxStyle.Critical)
            Exit Sub
        End If

        Dim sDokumententyp As String = Nothing
        If rbtnDokTypA.Checked Then sDokumententyp = "A"
        If rbtnDokTypB.Checked Then sDokumententyp = "B"
        If rbtnDokTypC.Checked Then sDokumententyp = "C"
        If rbtnDokTypD.Checked Then sDokumententyp = "D"
        If rbtnDokTypI.Checked Then sDokumententyp = "I"
        If rbtnDokTypK.Checked Then sDokumententyp = "K"
        ' Type 0 leaves the value Nothing, so the export clears the shared document type.
        If rbtnDokTyp0.Checked Then sDokumententyp = Nothing

        Dim DetailmengenGruppe As String = tbxDMG.Text.Trim
        Dim dateiPBXF As String = Path.Combine(sPfad, tbxPBXFDatei.Text.Trim)
        Dim Austauschdatei As String = Path.Combine(sPfad, tbxAustauschdatei.Text.Trim)
        Dim Adressnummer As String = tbxAdressnummer.Text.Trim
        Dim sSMEDatei As String = Path.Combine(sPfad, tbxSMEDatei.Text.Trim)
        Dim sKAGDatei As String = Path.Combine(sPfad, tbxKAGDatei.Text.Trim)
        Dim sEGLDatei As String = Path.Combine(sPfad, tbxEGLDatei.Text.Trim)
        Dim Datei_Fehler As String = Path.Combine(sPfad, tbxFehlerdatei.Text.Trim)

        ' The old error file is removed so its contents come only from this run. The convert calls
        ' receive its path, and the import branches rewrite it.
        If File.Exists(Datei_Fehler) Then File.Delete(Datei_Fehler)

        Select Case i_case
            ' Export reads the PBXF file and writes the exchange file. Empty type or address
            ' values are stored as Nothing in the shared fields that the conversion can see.
            Case 1
                If String.IsNullOrEmpty(sDokumententyp) = False Then
                    Entwicklung_Dokumententyp = sDokumententyp
                Else
                    Entwicklung_Dokumententyp = Nothing
                End If
                If String.IsNullOrEmpty(Adressnummer) = False Then
                    Entwicklung_Adressnummer = Adressnummer
                Else
                    Entwicklung_Adressnummer = Nothing
                End If

                Dim oBauSIA451 As New clsConvert
                If oBauSIA451.Convert(dateiPBXF, Austauschdatei, DetailmengenGruppe, Datei_Fehler, sSMEDatei, sKAGDatei, sEGLDatei) = ErrStatus.Ok Then
                    tbxFehlerprotokoll.Text = "OK."
                Else
                    tbxFehlerprotokoll.Text = "Fehler"
                End If
            ' Import passes the same arguments with source and target swapped. The shared type and
            ' address fields are not set here, so they keep whatever an earlier export stored.
            Case 2
                Dim oBauSIA451 As New clsConvert
                If oBauSIA451.Convert(Austauschdatei, dateiPBXF, DetailmengenGruppe, Datei_Fehler, sSMEDatei, sKAGDatei, sEGLDatei) = ErrStatus.Ok Then
                    tbxFehlerprotokoll.Text = "OK."
                Else
                    tbxFehlerprotokoll.Text = "Fehler"
                End If
            Case 3
                If Austauschformat = ".01S" Then
                    Dim o01SIA451 As New clsIfA92_SIA451
                    Dim Feedback As String = o01SIA451.Importdatei_AlleNormPosVar(Austauschdatei)
                    File.WriteAllText(Datei_Fehler, Feedback)

                    ' The feedback uses bare LF breaks. Replacing them with vbNewLine makes the
                    ' multiline text box show separate lines.
                    tbxFehlerprotokoll.Text = Replace(Feedback, vbLf, vbNewLine)
                ElseIf Austauschformat = ".CRBX" Then
                    Dim oCRBXSIA451 As New clsIfA18_SIA451
                    Dim Feedback As String = oCRBXSIA451.Importdatei_AlleNormPosVar(Austauschdatei)
                    File.WriteAllText(Datei_Fehler, Feedback)

                    tbxFehlerprotokoll.Text = Replace(Feedback, vbLf, vbNewLine)
                Else
                    Exit Select
                End If
            ' Detail quantities are only read from .CRBX files. For .01S nothing runs, and the log
            ' box keeps its previous text.
            Case 4
                If Austauschformat = ".CRBX" Then
                    Dim oCRBXSIA451 As New clsIfA18_SIA451
                    Dim Feedback As String = oCRBXSIA451.Importdatei_AlleDetailmengen(Austauschdatei)
                    File.WriteAllText(Datei_Fehler, Feedback)

                    tbxFehlerprotokoll.Text = Replace(Feedback, vbLf, vbNewLine)
                Else
                    Exit Select
                End If
            Case Else
                Exit Select
        End Select

    End Sub
End Class
