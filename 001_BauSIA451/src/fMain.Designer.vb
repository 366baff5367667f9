<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fMain
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.rbtnImportAllePositionen = New System.Windows.Forms.RadioButton()
        Me.rbtnImport = New System.Windows.Forms.RadioButton()
        Me.rbtnExport = New System.Windows.Forms.RadioButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.rbtnE1S = New System.Windows.Forms.RadioButton()
        Me.rbtn01S = New System.Windows.Forms.RadioButton()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.rbtnDokTyp0 = New System.Windows.Forms.RadioButton()
        Me.rbtnDokTypK = New System.Windows.Forms.RadioButton()
        Me.rbtnDokTypI = New System.Windows.Forms.RadioButton()
        Me.rbtnDokTypA = New System.Windows.Forms.RadioButton()
        Me.rbtnDokTypD = New System.Windows.Forms.RadioButton()
        Me.rbtnDokTypC = New System.Windows.Forms.RadioButton()
        Me.rbtnDokTypB = New System.Windows.Forms.RadioButton()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.tbxAdressnummer = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.tbxPBXFDatei = New System.Windows.Forms.TextBox()
        Me.tbxAustauschdatei = New System.Windows.Forms.TextBox()
        Me.tbxSMEDatei = New System.Windows.Forms.TextBox()
        Me.tbxKAGDatei = New System.Windows.Forms.TextBox()
        Me.tbxEGLDatei = New System.Windows.Forms.TextBox()
        Me.tbxFehlerdatei = New System.Windows.Forms.TextBox()
        Me.btnAusführen = New System.Windows.Forms.Button()
        Me.tbxFehlerprotokoll = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.tbxPfad = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.tbxDMG = New System.Windows.Forms.TextBox()
        Me.rbtnImportDetailmengen = New System.Windows.Forms.RadioButton()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 161)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(62, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "PBXF-Datei"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(11, 187)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(80, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Austauschdatei"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 239)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(58, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "SME-Datei"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(11, 265)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(57, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "KAG-Datei"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rbtnImportDetailmengen)
        Me.GroupBox1.Controls.Add(Me.rbtnImportAllePositionen)
        Me.GroupBox1.Controls.Add(Me.rbtnImport)
        Me.GroupBox1.Controls.Add(Me.rbtnExport)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(338, 47)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Funktion"
        '
        'rbtnImportAllePositionen
        '
        Me.rbtnImportAllePositionen.AutoSize = True
        Me.rbtnImportAllePositionen.Location = New System.Drawing.Point(169, 19)
        Me.rbtnImportAllePositionen.Name = "rbtnImportAllePositionen"
        Me.rbtnImportAllePositionen.Size = New System.Drawing.Size(43, 17)
        Me.rbtnImportAllePositionen.TabIndex = 2
        Me.rbtnImportAllePositionen.Text = "Info"
        Me.rbtnImportAllePositionen.UseVisualStyleBackColor = True
        '
        'rbtnImport
        '
        Me.rbtnImport.AutoSize = True
        Me.rbtnImport.Location = New System.Drawing.Point(93, 19)
        Me.rbtnImport.Name = "rbtnImport"
        Me.rbtnImport.Size = New System.Drawing.Size(54, 17)
        Me.rbtnImport.TabIndex = 1
        Me.rbtnImport.Text = "Import"
        Me.rbtnImport.UseVisualStyleBackColor = True
        '
        'rbtnExport
        '
        Me.rbtnExport.AutoSize = True
        Me.rbtnExport.Location = New System.Drawing.Point(16, 19)
        Me.rbtnExport.Name = "rbtnExport"
        Me.rbtnExport.Size = New System.Drawing.Size(55, 17)
        Me.rbtnExport.TabIndex = 0
        Me.rbtnExport.Text = "Export"
        Me.rbtnExport.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.rbtnE1S)
        Me.GroupBox2.Controls.Add(Me.rbtn01S)
        Me.GroupBox2.Location = New System.Drawing.Point(364, 12)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(165, 47)
        Me.GroupBox2.TabIndex = 8
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Austauschformat"
        '
        'rbtnE1S
        '
        Me.rbtnE1S.AutoSize = True
        Me.rbtnE1S.Location = New System.Drawing.Point(79, 19)
        Me.rbtnE1S.Name = "rbtnE1S"
        Me.rbtnE1S.Size = New System.Drawing.Size(57, 17)
        Me.rbtnE1S.TabIndex = 1
        Me.rbtnE1S.Text = ".CRBX"
        Me.rbtnE1S.UseVisualStyleBackColor = True
        '
        'rbtn01S
        '
        Me.rbtn01S.AutoSize = True
        Me.rbtn01S.Location = New System.Drawing.Point(16, 19)
        Me.rbtn01S.Name = "rbtn01S"
        Me.rbtn01S.Size = New System.Drawing.Size(47, 17)
        Me.rbtn01S.TabIndex = 0
        Me.rbtn01S.Text = ".01S"
        Me.rbtn01S.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.rbtnDokTyp0)
        Me.GroupBox3.Controls.Add(Me.rbtnDokTypK)
        Me.GroupBox3.Controls.Add(Me.rbtnDokTypI)
        Me.GroupBox3.Controls.Add(Me.rbtnDokTypA)
        Me.GroupBox3.Controls.Add(Me.rbtnDokTypD)
        Me.GroupBox3.Controls.Add(Me.rbtnDokTypC)
        Me.GroupBox3.Controls.Add(Me.rbtnDokTypB)
        Me.GroupBox3.ForeColor = System.Drawing.Color.Green
        Me.GroupBox3.Location = New System.Drawing.Point(12, 65)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(517, 47)
        Me.GroupBox3.TabIndex = 9
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "(Dokumententyp)"
        '
        'rbtnDokTyp0
        '
        Me.rbtnDokTyp0.AutoSize = True
        Me.rbtnDokTyp0.Location = New System.Drawing.Point(440, 19)
        Me.rbtnDokTyp0.Name = "rbtnDokTyp0"
        Me.rbtnDokTyp0.Size = New System.Drawing.Size(56, 17)
        Me.rbtnDokTyp0.TabIndex = 6
        Me.rbtnDokTyp0.TabStop = True
        Me.rbtnDokTyp0.Text = "(Datei)"
        Me.rbtnDokTyp0.UseVisualStyleBackColor = True
        '
        'rbtnDokTypK
        '
        Me.rbtnDokTypK.AutoSize = True
        Me.rbtnDokTypK.Location = New System.Drawing.Point(402, 19)
        Me.rbtnDokTypK.Name = "rbtnDokTypK"
        Me.rbtnDokTypK.Size = New System.Drawing.Size(32, 17)
        Me.rbtnDokTypK.TabIndex = 5
        Me.rbtnDokTypK.Text = "K"
        Me.rbtnDokTypK.UseVisualStyleBackColor = True
        '
        'rbtnDokTypI
        '
        Me.rbtnDokTypI.AutoSize = True
        Me.rbtnDokTypI.Location = New System.Drawing.Point(368, 19)
        Me.rbtnDokTypI.Name = "rbtnDokTypI"
        Me.rbtnDokTypI.Size = New System.Drawing.Size(28, 17)
        Me.rbtnDokTypI.TabIndex = 4
        Me.rbtnDokTypI.Text = "I"
        Me.rbtnDokTypI.UseVisualStyleBackColor = True
        '
        'rbtnDokTypA
        '
        Me.rbtnDokTypA.AutoSize = True
        Me.rbtnDokTypA.Location = New System.Drawing.Point(290, 19)
        Me.rbtnDokTypA.Name = "rbtnDokTypA"
        Me.rbtnDokTypA.Size = New System.Drawing.Size(60, 17)
        Me.rbtnDokTypA.TabIndex = 3
        Me.rbtnDokTypA.Text = "A  MLV"
        Me.rbtnDokTypA.UseVisualStyleBackColor = True
        '
        'rbtnDokTypD
        '
        Me.rbtnDokTypD.AutoSize = True
        Me.rbtnDokTypD.Location = New System.Drawing.Point(211, 19)
        Me.rbtnDokTypD.Name = "rbtnDokTypD"
        Me.rbtnDokTypD.Size = New System.Drawing.Size(73, 17)
        Me.rbtnDokTypD.TabIndex = 2
        Me.rbtnDokTypD.Text = "D  Vertrag"
        Me.rbtnDokTypD.UseVisualStyleBackColor = True
        '
        'rbtnDokTypC
        '
        Me.rbtnDokTypC.AutoSize = True
        Me.rbtnDokTypC.Location = New System.Drawing.Point(130, 19)
        Me.rbtnDokTypC.Name = "rbtnDokTypC"
        Me.rbtnDokTypC.Size = New System.Drawing.Size(75, 17)
        Me.rbtnDokTypC.TabIndex = 1
        Me.rbtnDokTypC.Text = "C Angebot"
        Me.rbtnDokTypC.UseVisualStyleBackColor = True
        '
        'rbtnDokTypB
        '
        Me.rbtnDokTypB.AutoSize = True
        Me.rbtnDokTypB.Location = New System.Drawing.Point(16, 19)
        Me.rbtnDokTypB.Name = "rbtnDokTypB"
        Me.rbtnDokTypB.Size = New System.Drawing.Size(108, 17)
        Me.rbtnDokTypB.TabIndex = 0
        Me.rbtnDokTypB.Text = "B  Ausschreibung"
        Me.rbtnDokTypB.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ForeColor = System.Drawing.Color.Green
        Me.Label5.Location = New System.Drawing.Point(12, 213)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(82, 13)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "(Adressnummer)"
        '
        'tbxAdressnummer
        '
        Me.tbxAdressnummer.Location = New System.Drawing.Point(114, 210)
        Me.tbxAdressnummer.Name = "tbxAdressnummer"
        Me.tbxAdressnummer.Size = New System.Drawing.Size(76, 20)
        Me.tbxAdressnummer.TabIndex = 15
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(11, 291)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(56, 13)
        Me.Label6.TabIndex = 12
        Me.Label6.Text = "EGL-Datei"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(11, 324)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(59, 13)
        Me.Label7.TabIndex = 13
        Me.Label7.Text = "Fehlerdatei"
        '
        'tbxPBXFDatei
        '
        Me.tbxPBXFDatei.Location = New System.Drawing.Point(114, 158)
        Me.tbxPBXFDatei.Name = "tbxPBXFDatei"
        Me.tbxPBXFDatei.Size = New System.Drawing.Size(132, 20)
        Me.tbxPBXFDatei.TabIndex = 13
        '
        'tbxAustauschdatei
        '
        Me.tbxAustauschdatei.Location = New System.Drawing.Point(114, 184)
        Me.tbxAustauschdatei.Name = "tbxAustauschdatei"
        Me.tbxAustauschdatei.Size = New System.Drawing.Size(132, 20)
        Me.tbxAustauschdatei.TabIndex = 14
        '
        'tbxSMEDatei
        '
        Me.tbxSMEDatei.Location = New System.Drawing.Point(114, 236)
        Me.tbxSMEDatei.Name = "tbxSMEDatei"
        Me.tbxSMEDatei.Size = New System.Drawing.Size(132, 20)
        Me.tbxSMEDatei.TabIndex = 16
        '
        'tbxKAGDatei
        '
        Me.tbxKAGDatei.Location = New System.Drawing.Point(114, 262)
        Me.tbxKAGDatei.Name = "tbxKAGDatei"
        Me.tbxKAGDatei.Size = New System.Drawing.Size(132, 20)
        Me.tbxKAGDatei.TabIndex = 17
        '
        'tbxEGLDatei
        '
        Me.tbxEGLDatei.Location = New System.Drawing.Point(114, 288)
        Me.tbxEGLDatei.Name = "tbxEGLDatei"
        Me.tbxEGLDatei.Size = New System.Drawing.Size(132, 20)
        Me.tbxEGLDatei.TabIndex = 18
        '
        'tbxFehlerdatei
        '
        Me.tbxFehlerdatei.Location = New System.Drawing.Point(114, 321)
        Me.tbxFehlerdatei.Name = "tbxFehlerdatei"
        Me.tbxFehlerdatei.Size = New System.Drawing.Size(132, 20)
        Me.tbxFehlerdatei.TabIndex = 19
        '
        'btnAusführen
        '
        Me.btnAusführen.Location = New System.Drawing.Point(15, 356)
        Me.btnAusführen.Name = "btnAusführen"
        Me.btnAusführen.Size = New System.Drawing.Size(515, 24)
        Me.btnAusführen.TabIndex = 20
        Me.btnAusführen.Text = "Ausführen"
        Me.btnAusführen.UseVisualStyleBackColor = True
        '
        'tbxFehlerprotokoll
        '
        Me.tbxFehlerprotokoll.Location = New System.Drawing.Point(15, 396)
        Me.tbxFehlerprotokoll.Multiline = True
        Me.tbxFehlerprotokoll.Name = "tbxFehlerprotokoll"
        Me.tbxFehlerprotokoll.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tbxFehlerprotokoll.Size = New System.Drawing.Size(514, 224)
        Me.tbxFehlerprotokoll.TabIndex = 21
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(12, 124)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(53, 13)
        Me.Label8.TabIndex = 22
        Me.Label8.Text = "Dateipfad"
        '
        'tbxPfad
        '
        Me.tbxPfad.Location = New System.Drawing.Point(114, 121)
        Me.tbxPfad.Name = "tbxPfad"
        Me.tbxPfad.Size = New System.Drawing.Size(415, 20)
        Me.tbxPfad.TabIndex = 11
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(281, 161)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(122, 13)
        Me.Label9.TabIndex = 23
        Me.Label9.Text = "Detailmengen (Gruppen)"
        '
        'tbxDMG
        '
        Me.tbxDMG.Location = New System.Drawing.Point(414, 158)
        Me.tbxDMG.Name = "tbxDMG"
        Me.tbxDMG.Size = New System.Drawing.Size(86, 20)
        Me.tbxDMG.TabIndex = 24
        '
        'rbtnImportDetailmengen
        '
        Me.rbtnImportDetailmengen.AutoSize = True
        Me.rbtnImportDetailmengen.Location = New System.Drawing.Point(231, 19)
        Me.rbtnImportDetailmengen.Name = "rbtnImportDetailmengen"
        Me.rbtnImportDetailmengen.Size = New System.Drawing.Size(90, 17)
        Me.rbtnImportDetailmengen.TabIndex = 3
        Me.rbtnImportDetailmengen.TabStop = True
        Me.rbtnImportDetailmengen.Text = "Detailmengen"
        Me.rbtnImportDetailmengen.UseVisualStyleBackColor = True
        '
        'fMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(543, 632)
        Me.Controls.Add(Me.tbxDMG)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.tbxPfad)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.tbxFehlerprotokoll)
        Me.Controls.Add(Me.btnAusführen)
        Me.Controls.Add(Me.tbxFehlerdatei)
        Me.Controls.Add(Me.tbxEGLDatei)
        Me.Controls.Add(Me.tbxKAGDatei)
        Me.Controls.Add(Me.tbxSMEDatei)
        Me.Controls.Add(Me.tbxAustauschdatei)
        Me.Controls.Add(Me.tbxPBXFDatei)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.tbxAdressnummer)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "fMain"
        Me.Text = "Valdalor Bau  -  SIA451-Konvertierungsprogramm"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents rbtnImportAllePositionen As RadioButton
    Friend WithEvents rbtnImport As RadioButton
    Friend WithEvents rbtnExport As RadioButton
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents rbtnE1S As RadioButton
    Friend WithEvents rbtn01S As RadioButton
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents rbtnDokTypK As RadioButton
    Friend WithEvents rbtnDokTypI As RadioButton
    Friend WithEvents rbtnDokTypA As RadioButton
    Friend WithEvents rbtnDokTypD As RadioButton
    Friend WithEvents rbtnDokTypC As RadioButton
    Friend WithEvents rbtnDokTypB As RadioButton
    Friend WithEvents Label5 As Label
    Friend WithEvents tbxAdressnummer As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents tbxPBXFDatei As TextBox
    Friend WithEvents tbxAustauschdatei As TextBox
    Friend WithEvents tbxSMEDatei As TextBox
    Friend WithEvents tbxKAGDatei As TextBox
    Friend WithEvents tbxEGLDatei As TextBox
    Friend WithEvents tbxFehlerdatei As TextBox
    Friend WithEvents btnAusführen As Button
    Friend WithEvents tbxFehlerprotokoll As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents tbxPfad As TextBox
    Friend WithEvents rbtnDokTyp0 As RadioButton
    Friend WithEvents Label9 As Label
    Friend WithEvents tbxDMG As TextBox
    Friend WithEvents rbtnImportDetailmengen As RadioButton
End Class
