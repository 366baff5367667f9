<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
		Me.tbxLANLAVIKOrdner = New System.Windows.Forms.TextBox()
		Me.btnLesen = New System.Windows.Forms.Button()
		Me.SuspendLayout()
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Location = New System.Drawing.Point(12, 30)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(64, 13)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "LANLAVIK-Ordner"
		'
		'tbxLANLAVIKOrdner
		'
		Me.tbxLANLAVIKOrdner.Location = New System.Drawing.Point(100, 27)
		Me.tbxLANLAVIKOrdner.Name = "tbxLANLAVIKOrdner"
		Me.tbxLANLAVIKOrdner.Size = New System.Drawing.Size(455, 20)
		Me.tbxLANLAVIKOrdner.TabIndex = 1
		'
		'btnLesen
		'
		Me.btnLesen.Location = New System.Drawing.Point(100, 73)
		Me.btnLesen.Name = "btnLesen"
		Me.btnLesen.Size = New System.Drawing.Size(173, 23)
		Me.btnLesen.TabIndex = 2
		Me.btnLesen.Text = "Refresh"
		Me.btnLesen.UseVisualStyleBackColor = True
		'
		'Form1
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(800, 450)
		Me.Controls.Add(Me.btnLesen)
		Me.Controls.Add(Me.tbxLANLAVIKOrdner)
		Me.Controls.Add(Me.Label1)
		Me.Name = "Form1"
		Me.Text = "Form1"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents Label1 As Label
	Friend WithEvents tbxLANLAVIKOrdner As TextBox
	Friend WithEvents btnLesen As Button
End Class
