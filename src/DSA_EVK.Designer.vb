<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DSA_EVK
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
    Friend WithEvents LoginButton As DSA_EVK_SW.CustomButton
    Friend WithEvents FileList As System.Windows.Forms.ListBox
    Friend WithEvents PatternList As System.Windows.Forms.ListBox
    Friend WithEvents ConnectButton As DSA_EVK_SW.CustomButton
    Friend WithEvents SendButton As DSA_EVK_SW.CustomButton
    Friend WithEvents StatusLabel As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LoginButton = New DSA_EVK_SW.CustomButton()
        Me.FileList = New System.Windows.Forms.ListBox()
        Me.PatternList = New System.Windows.Forms.ListBox()
        Me.ConnectButton = New DSA_EVK_SW.CustomButton()
        Me.SendButton = New DSA_EVK_SW.CustomButton()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'LoginButton
        '
        Me.LoginButton.Location = New System.Drawing.Point(12, 12)
        Me.LoginButton.Name = "LoginButton"
        Me.LoginButton.Size = New System.Drawing.Size(94, 23)
        Me.LoginButton.TabIndex = 0
        Me.LoginButton.Text = "&Login"
        '
        'FileList
        '
        Me.FileList.Location = New System.Drawing.Point(12, 41)
        Me.FileList.Name = "FileList"
        Me.FileList.Size = New System.Drawing.Size(200, 212)
        Me.FileList.TabIndex = 1
        '
        'PatternList
        '
        Me.PatternList.Location = New System.Drawing.Point(224, 41)
        Me.PatternList.Name = "PatternList"
        Me.PatternList.Size = New System.Drawing.Size(200, 212)
        Me.PatternList.TabIndex = 2
        '
        'ConnectButton
        '
        Me.ConnectButton.Location = New System.Drawing.Point(224, 12)
        Me.ConnectButton.Name = "ConnectButton"
        Me.ConnectButton.Size = New System.Drawing.Size(94, 23)
        Me.ConnectButton.TabIndex = 3
        Me.ConnectButton.Text = "&Connect"
        '
        'SendButton
        '
        Me.SendButton.Location = New System.Drawing.Point(330, 12)
        Me.SendButton.Name = "SendButton"
        Me.SendButton.Size = New System.Drawing.Size(94, 23)
        Me.SendButton.TabIndex = 4
        Me.SendButton.Text = "&Send"
        '
        'StatusLabel
        '
        Me.StatusLabel.Location = New System.Drawing.Point(12, 262)
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(412, 23)
        Me.StatusLabel.TabIndex = 5
        '
        'DSA_EVK
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(436, 294)
        Me.Controls.Add(Me.StatusLabel)
        Me.Controls.Add(Me.SendButton)
        Me.Controls.Add(Me.ConnectButton)
        Me.Controls.Add(Me.PatternList)
        Me.Controls.Add(Me.FileList)
        Me.Controls.Add(Me.LoginButton)
        Me.Name = "DSA_EVK"
        Me.Text = "DSA EVK"
        Me.ResumeLayout(False)

    End Sub

End Class
