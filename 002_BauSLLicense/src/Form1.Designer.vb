<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tbxUserName = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbxUserID = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tbxUserPassword = New System.Windows.Forms.TextBox()
        Me.btnLicenseNew = New System.Windows.Forms.Button()
        Me.btnLicenseRenew = New System.Windows.Forms.Button()
        Me.btnLicenseEnd = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(57, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "UserName"
        '
        'tbxUserName
        '
        Me.tbxUserName.Location = New System.Drawing.Point(117, 27)
        Me.tbxUserName.Name = "tbxUserName"
        Me.tbxUserName.Size = New System.Drawing.Size(150, 20)
        Me.tbxUserName.TabIndex = 1
        Me.tbxUserName.Text = "DemoBauSLSL"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(40, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "UserID"
        '
        'tbxUserID
        '
        Me.tbxUserID.Location = New System.Drawing.Point(117, 53)
        Me.tbxUserID.Name = "tbxUserID"
        Me.tbxUserID.Size = New System.Drawing.Size(77, 20)
        Me.tbxUserID.TabIndex = 3
        Me.tbxUserID.Text = "5000"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 82)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(75, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "UserPassword"
        '
        'tbxUserPassword
        '
        Me.tbxUserPassword.Location = New System.Drawing.Point(117, 79)
        Me.tbxUserPassword.Name = "tbxUserPassword"
        Me.tbxUserPassword.Size = New System.Drawing.Size(77, 20)
        Me.tbxUserPassword.TabIndex = 5
        Me.tbxUserPassword.Text = "PASSWORD_PLACEHOLDER"
        '
        'btnLicenseNew
        '
        Me.btnLicenseNew.Location = New System.Drawing.Point(117, 117)
        Me.btnLicenseNew.Name = "btnLicenseNew"
        Me.btnLicenseNew.Size = New System.Drawing.Size(120, 23)
        Me.btnLicenseNew.TabIndex = 6
        Me.btnLicenseNew.Text = "Lizenz abfragen"
        Me.btnLicenseNew.UseVisualStyleBackColor = True
        '
        'btnLicenseRenew
        '
        Me.btnLicenseRenew.Location = New System.Drawing.Point(119, 146)
        Me.btnLicenseRenew.Name = "btnLicenseRenew"
        Me.btnLicenseRenew.Size = New System.Drawing.Size(118, 23)
        Me.btnLicenseRenew.TabIndex = 7
        Me.btnLicenseRenew.Text = "Lizenz erneuern"
        Me.btnLicenseRenew.UseVisualStyleBackColor = True
        '
        'btnLicenseEnd
        '
        Me.btnLicenseEnd.Location = New System.Drawing.Point(119, 175)
        Me.btnLicenseEnd.Name = "btnLicenseEnd"
        Me.btnLicenseEnd.Size = New System.Drawing.Size(118, 23)
        Me.btnLicenseEnd.TabIndex = 8
        Me.btnLicenseEnd.Text = "Lizenz zurückgeben"
        Me.btnLicenseEnd.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(365, 223)
        Me.Controls.Add(Me.btnLicenseEnd)
        Me.Controls.Add(Me.btnLicenseRenew)
        Me.Controls.Add(Me.btnLicenseNew)
        Me.Controls.Add(Me.tbxUserPassword)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.tbxUserID)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbxUserName)
        Me.Controls.Add(Me.Label1)
        Me.Name = "Form1"
        Me.Text = "BauSL-License (Usercode:5000..6999)"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tbxUserName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbxUserID As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tbxUserPassword As System.Windows.Forms.TextBox
    Friend WithEvents btnLicenseNew As System.Windows.Forms.Button
    Friend WithEvents btnLicenseRenew As System.Windows.Forms.Button
    Friend WithEvents btnLicenseEnd As System.Windows.Forms.Button

End Class
