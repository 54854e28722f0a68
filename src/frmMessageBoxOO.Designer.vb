<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMessageBoxOO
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
        Me.pIcon = New System.Windows.Forms.PictureBox()
        Me.lMessage = New System.Windows.Forms.Label()
        Me.pButtons = New System.Windows.Forms.FlowLayoutPanel()
        Me.bButton3 = New System.Windows.Forms.Button()
        Me.bButton2 = New System.Windows.Forms.Button()
        Me.bButton1 = New System.Windows.Forms.Button()
        CType(Me.pIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'pIcon
        '
        Me.pIcon.Location = New System.Drawing.Point(16, 16)
        Me.pIcon.Name = "pIcon"
        Me.pIcon.Size = New System.Drawing.Size(32, 32)
        Me.pIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pIcon.TabIndex = 0
        Me.pIcon.TabStop = False
        '
        'lMessage
        '
        Me.lMessage.Location = New System.Drawing.Point(60, 16)
        Me.lMessage.Name = "lMessage"
        Me.lMessage.Size = New System.Drawing.Size(352, 80)
        Me.lMessage.TabIndex = 1
        Me.lMessage.Text = "Message"
        '
        'pButtons
        '
        Me.pButtons.Controls.Add(Me.bButton3)
        Me.pButtons.Controls.Add(Me.bButton2)
        Me.pButtons.Controls.Add(Me.bButton1)
        Me.pButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pButtons.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.pButtons.Location = New System.Drawing.Point(0, 106)
        Me.pButtons.Name = "pButtons"
        Me.pButtons.Padding = New System.Windows.Forms.Padding(6)
        Me.pButtons.Size = New System.Drawing.Size(424, 45)
        Me.pButtons.TabIndex = 2
        '
        'bButton3
        '
        Me.bButton3.Name = "bButton3"
        Me.bButton3.Size = New System.Drawing.Size(110, 27)
        Me.bButton3.TabIndex = 5
        Me.bButton3.UseVisualStyleBackColor = True
        '
        'bButton2
        '
        Me.bButton2.Name = "bButton2"
        Me.bButton2.Size = New System.Drawing.Size(110, 27)
        Me.bButton2.TabIndex = 4
        Me.bButton2.UseVisualStyleBackColor = True
        '
        'bButton1
        '
        Me.bButton1.Name = "bButton1"
        Me.bButton1.Size = New System.Drawing.Size(110, 27)
        Me.bButton1.TabIndex = 3
        Me.bButton1.UseVisualStyleBackColor = True
        '
        'frmMessageBoxOO
        '
        Me.AcceptButton = Me.bButton1
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(424, 151)
        Me.Controls.Add(Me.pButtons)
        Me.Controls.Add(Me.lMessage)
        Me.Controls.Add(Me.pIcon)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMessageBoxOO"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Message"
        CType(Me.pIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pButtons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pIcon As System.Windows.Forms.PictureBox
    Friend WithEvents lMessage As System.Windows.Forms.Label
    Friend WithEvents pButtons As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents bButton3 As System.Windows.Forms.Button
    Friend WithEvents bButton2 As System.Windows.Forms.Button
    Friend WithEvents bButton1 As System.Windows.Forms.Button
End Class
