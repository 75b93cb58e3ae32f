<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class LaunchDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.FirstLabel = New System.Windows.Forms.Label()
        Me.SecondLabel = New System.Windows.Forms.Label()
        Me.ThirdLabel = New System.Windows.Forms.Label()
        Me.btOpen = New System.Windows.Forms.Button()
        Me.btEnd = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'FirstLabel
        '
        Me.FirstLabel.AutoSize = True
        Me.FirstLabel.Font = New System.Drawing.Font(LicenseTexts.LabelFontName(), 9.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FirstLabel.Location = New System.Drawing.Point(16, 16)
        Me.FirstLabel.Name = LicenseTexts.FirstLabelName()
        Me.FirstLabel.Size = New System.Drawing.Size(441, 13)
        Me.FirstLabel.TabIndex = 0
        Me.FirstLabel.Text = LicenseTexts.FirstLabelText()
        '
        'SecondLabel
        '
        Me.SecondLabel.AutoSize = True
        Me.SecondLabel.Font = New System.Drawing.Font(LicenseTexts.LabelFontName(), 9.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.SecondLabel.Location = New System.Drawing.Point(16, 48)
        Me.SecondLabel.Name = LicenseTexts.SecondLabelName()
        Me.SecondLabel.Size = New System.Drawing.Size(511, 26)
        Me.SecondLabel.TabIndex = 1
        Me.SecondLabel.Text = LicenseTexts.SecondLabelText()
        '
        'ThirdLabel
        '
        Me.ThirdLabel.AutoSize = True
        Me.ThirdLabel.Font = New System.Drawing.Font(LicenseTexts.LabelFontName(), 9.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ThirdLabel.Location = New System.Drawing.Point(16, 104)
        Me.ThirdLabel.Name = LicenseTexts.ThirdLabelName()
        Me.ThirdLabel.Size = New System.Drawing.Size(392, 13)
        Me.ThirdLabel.TabIndex = 2
        Me.ThirdLabel.Text = LicenseTexts.ThirdLabelText()
        '
        'btOpen
        '
        Me.btOpen.Location = New System.Drawing.Point(120, 152)
        Me.btOpen.Name = LicenseTexts.OpenButtonName()
        Me.btOpen.Size = New System.Drawing.Size(209, 33)
        Me.btOpen.TabIndex = 3
        Me.btOpen.Text = LicenseTexts.OpenButtonText()
        Me.btOpen.UseVisualStyleBackColor = True
        '
        'btEnd
        '
        Me.btEnd.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btEnd.Location = New System.Drawing.Point(336, 152)
        Me.btEnd.Name = LicenseTexts.EndButtonName()
        Me.btEnd.Size = New System.Drawing.Size(81, 33)
        Me.btEnd.TabIndex = 4
        Me.btEnd.Text = LicenseTexts.EndButtonText()
        Me.btEnd.UseVisualStyleBackColor = True
        '
        'LaunchDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btEnd
        Me.ClientSize = New System.Drawing.Size(565, 202)
        Me.Controls.Add(Me.btEnd)
        Me.Controls.Add(Me.btOpen)
        Me.Controls.Add(Me.ThirdLabel)
        Me.Controls.Add(Me.SecondLabel)
        Me.Controls.Add(Me.FirstLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = LicenseTexts.DialogName()
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = LicenseTexts.DialogName()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents FirstLabel As System.Windows.Forms.Label
    Friend WithEvents SecondLabel As System.Windows.Forms.Label
    Friend WithEvents ThirdLabel As System.Windows.Forms.Label
    Friend WithEvents btOpen As System.Windows.Forms.Button
    Friend WithEvents btEnd As System.Windows.Forms.Button
End Class
