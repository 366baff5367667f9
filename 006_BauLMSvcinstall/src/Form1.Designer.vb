<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.btnInstallieren = New System.Windows.Forms.Button
        Me.btnDeinstallieren = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(451, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Installiert/deinstalliert einen Windows-Dienst für das Lizenzverwaltungsprogramm" & _
            " 'Valdalor Bau'."
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 60)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(302, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Folgende wichtige Punkte sind für die Installation zu beachten:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 90)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(10, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "-"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(28, 90)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(180, 13)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Sie benötigen Administratorenrechte."
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 120)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(10, 13)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "-"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(28, 120)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(378, 13)
        Me.Label6.TabIndex = 5
        Me.Label6.Text = "Auf dem Server muss das Programm 'Valdalor Bau' registriert sein (BauReg.exe)."
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(12, 150)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(10, 13)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "-"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(28, 150)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(452, 35)
        Me.Label8.TabIndex = 7
        Me.Label8.Text = "Mit dem direkten Aufstarten des Lizenzverwaltungprogramms (BauLM.exe) kann die ko" & _
            "rrekte Funktionalität auf dem Server getestet werden, bevor der Dienst installier" & _
            "t wird."
        '
        'btnInstallieren
        '
        Me.btnInstallieren.Location = New System.Drawing.Point(15, 218)
        Me.btnInstallieren.Name = "btnInstallieren"
        Me.btnInstallieren.Size = New System.Drawing.Size(138, 26)
        Me.btnInstallieren.TabIndex = 8
        Me.btnInstallieren.Text = "Dienst installieren"
        Me.btnInstallieren.UseVisualStyleBackColor = True
        '
        'btnDeinstallieren
        '
        Me.btnDeinstallieren.Location = New System.Drawing.Point(176, 218)
        Me.btnDeinstallieren.Name = "btnDeinstallieren"
        Me.btnDeinstallieren.Size = New System.Drawing.Size(138, 26)
        Me.btnDeinstallieren.TabIndex = 9
        Me.btnDeinstallieren.Text = "Dienst deinstallieren"
        Me.btnDeinstallieren.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(493, 272)
        Me.Controls.Add(Me.btnDeinstallieren)
        Me.Controls.Add(Me.btnInstallieren)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Name = "Form1"
        Me.Text = "Installation Windows-Dienst für Valdalor Bau."
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents btnInstallieren As System.Windows.Forms.Button
    Friend WithEvents btnDeinstallieren As System.Windows.Forms.Button

End Class
