<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tbxLANLAVIKOrdner = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.rbtnAlle = New System.Windows.Forms.RadioButton()
        Me.rbtnKapitel = New System.Windows.Forms.RadioButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tbxKapitelVersionsjahr = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.tbxKapitelSprache = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.tbxKapitelNummer = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.tbxKapitelStand = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.tbxPRDValid = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.tbxECOValid = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.tbxREVValid = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.tbxUhrzeit = New System.Windows.Forms.TextBox()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.btnStartSofort = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.btnBeenden = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(38, 36)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(105, 15)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Ordner LANLAVIK-Daten"
        '
        'tbxLANLAVIKOrdner
        '
        Me.tbxLANLAVIKOrdner.Location = New System.Drawing.Point(171, 33)
        Me.tbxLANLAVIKOrdner.Name = "tbxLANLAVIKOrdner"
        Me.tbxLANLAVIKOrdner.Size = New System.Drawing.Size(430, 23)
        Me.tbxLANLAVIKOrdner.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(38, 80)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(71, 15)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "NPK-Kapitel"
        '
        'rbtnAlle
        '
        Me.rbtnAlle.AutoSize = True
        Me.rbtnAlle.Checked = True
        Me.rbtnAlle.Location = New System.Drawing.Point(171, 77)
        Me.rbtnAlle.Name = "rbtnAlle"
        Me.rbtnAlle.Size = New System.Drawing.Size(45, 19)
        Me.rbtnAlle.TabIndex = 3
        Me.rbtnAlle.TabStop = True
        Me.rbtnAlle.Text = "Alle"
        Me.rbtnAlle.UseVisualStyleBackColor = True
        '
        'rbtnKapitel
        '
        Me.rbtnKapitel.AutoSize = True
        Me.rbtnKapitel.Location = New System.Drawing.Point(171, 104)
        Me.rbtnKapitel.Name = "rbtnKapitel"
        Me.rbtnKapitel.Size = New System.Drawing.Size(64, 19)
        Me.rbtnKapitel.TabIndex = 4
        Me.rbtnKapitel.Text = "Kapitel:"
        Me.rbtnKapitel.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(248, 106)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(70, 15)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Versionsjahr"
        '
        'tbxKapitelVersionsjahr
        '
        Me.tbxKapitelVersionsjahr.Location = New System.Drawing.Point(355, 103)
        Me.tbxKapitelVersionsjahr.Name = "tbxKapitelVersionsjahr"
        Me.tbxKapitelVersionsjahr.ReadOnly = True
        Me.tbxKapitelVersionsjahr.Size = New System.Drawing.Size(116, 23)
        Me.tbxKapitelVersionsjahr.TabIndex = 6
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(248, 136)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(49, 15)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Sprache"
        '
        'tbxKapitelSprache
        '
        Me.tbxKapitelSprache.Location = New System.Drawing.Point(355, 133)
        Me.tbxKapitelSprache.Name = "tbxKapitelSprache"
        Me.tbxKapitelSprache.ReadOnly = True
        Me.tbxKapitelSprache.Size = New System.Drawing.Size(116, 23)
        Me.tbxKapitelSprache.TabIndex = 8
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(248, 166)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(89, 15)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "Kapitelnummer"
        '
        'tbxKapitelNummer
        '
        Me.tbxKapitelNummer.Location = New System.Drawing.Point(355, 163)
        Me.tbxKapitelNummer.Name = "tbxKapitelNummer"
        Me.tbxKapitelNummer.ReadOnly = True
        Me.tbxKapitelNummer.Size = New System.Drawing.Size(116, 23)
        Me.tbxKapitelNummer.TabIndex = 10
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(248, 196)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(37, 15)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Stand"
        '
        'tbxKapitelStand
        '
        Me.tbxKapitelStand.Location = New System.Drawing.Point(355, 193)
        Me.tbxKapitelStand.Name = "tbxKapitelStand"
        Me.tbxKapitelStand.ReadOnly = True
        Me.tbxKapitelStand.Size = New System.Drawing.Size(116, 23)
        Me.tbxKapitelStand.TabIndex = 12
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(38, 257)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(229, 15)
        Me.Label7.TabIndex = 13
        Me.Label7.Text = "Gültigkeitsdauer (Tage) der Cache-Dateien"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(308, 257)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(29, 15)
        Me.Label8.TabIndex = 14
        Me.Label8.Text = "PRD"
        '
        'tbxPRDValid
        '
        Me.tbxPRDValid.Location = New System.Drawing.Point(350, 254)
        Me.tbxPRDValid.Name = "tbxPRDValid"
        Me.tbxPRDValid.Size = New System.Drawing.Size(44, 23)
        Me.tbxPRDValid.TabIndex = 15
        Me.tbxPRDValid.Text = "1"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(411, 257)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(30, 15)
        Me.Label9.TabIndex = 16
        Me.Label9.Text = "ECO"
        '
        'tbxECOValid
        '
        Me.tbxECOValid.Location = New System.Drawing.Point(451, 254)
        Me.tbxECOValid.Name = "tbxECOValid"
        Me.tbxECOValid.Size = New System.Drawing.Size(44, 23)
        Me.tbxECOValid.TabIndex = 17
        Me.tbxECOValid.Text = "1"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(517, 257)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(27, 15)
        Me.Label10.TabIndex = 18
        Me.Label10.Text = "REV"
        '
        'tbxREVValid
        '
        Me.tbxREVValid.Location = New System.Drawing.Point(558, 254)
        Me.tbxREVValid.Name = "tbxREVValid"
        Me.tbxREVValid.Size = New System.Drawing.Size(44, 23)
        Me.tbxREVValid.TabIndex = 19
        Me.tbxREVValid.Text = "1"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(38, 325)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(168, 15)
        Me.Label11.TabIndex = 20
        Me.Label11.Text = "Aktualisierungs-Uhrzeit im Tag"
        '
        'tbxUhrzeit
        '
        Me.tbxUhrzeit.Location = New System.Drawing.Point(223, 322)
        Me.tbxUhrzeit.Name = "tbxUhrzeit"
        Me.tbxUhrzeit.Size = New System.Drawing.Size(59, 23)
        Me.tbxUhrzeit.TabIndex = 21
        Me.tbxUhrzeit.Text = "04:30"
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(305, 319)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(190, 27)
        Me.btnStart.TabIndex = 22
        Me.btnStart.Text = "Tägliche Ausführung starten"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'btnStartSofort
        '
        Me.btnStartSofort.Location = New System.Drawing.Point(42, 371)
        Me.btnStartSofort.Name = "btnStartSofort"
        Me.btnStartSofort.Size = New System.Drawing.Size(560, 27)
        Me.btnStartSofort.TabIndex = 23
        Me.btnStartSofort.Text = "Ausführung sofort starten und danach das Programm beenden."
        Me.btnStartSofort.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        '
        'btnBeenden
        '
        Me.btnBeenden.Location = New System.Drawing.Point(520, 319)
        Me.btnBeenden.Name = "btnBeenden"
        Me.btnBeenden.Size = New System.Drawing.Size(82, 27)
        Me.btnBeenden.TabIndex = 24
        Me.btnBeenden.Text = "Beenden"
        Me.btnBeenden.UseVisualStyleBackColor = True
        Me.btnBeenden.Visible = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(656, 443)
        Me.Controls.Add(Me.btnBeenden)
        Me.Controls.Add(Me.btnStartSofort)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.tbxUhrzeit)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.tbxREVValid)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.tbxECOValid)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.tbxPRDValid)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.tbxKapitelStand)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.tbxKapitelNummer)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.tbxKapitelSprache)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.tbxKapitelVersionsjahr)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.rbtnKapitel)
        Me.Controls.Add(Me.rbtnAlle)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbxLANLAVIKOrdner)
        Me.Controls.Add(Me.Label1)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "Valdalor Bau  -  Aktualisierung Kontextdaten PRD/ECO/REV (Positionsliste)"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents tbxLANLAVIKOrdner As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents rbtnAlle As RadioButton
    Friend WithEvents rbtnKapitel As RadioButton
    Friend WithEvents Label3 As Label
    Friend WithEvents tbxKapitelVersionsjahr As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents tbxKapitelSprache As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents tbxKapitelNummer As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents tbxKapitelStand As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents tbxPRDValid As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents tbxECOValid As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents tbxREVValid As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents tbxUhrzeit As TextBox
    Friend WithEvents btnStart As Button
    Friend WithEvents btnStartSofort As Button
    Friend WithEvents Timer1 As Timer
    Friend WithEvents btnBeenden As Button
End Class
