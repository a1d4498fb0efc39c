<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form2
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
        Me.releaseConnButton = New System.Windows.Forms.Button()
        Me.notificationTextBox = New System.Windows.Forms.TextBox()
        Me.openPoolButton = New System.Windows.Forms.Button()
        Me.getConnButton = New System.Windows.Forms.Button()
        Me.makePoolButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'releaseConnButton
        '
        Me.releaseConnButton.Location = New System.Drawing.Point(26, 101)
        Me.releaseConnButton.Name = "releaseConnButton"
        Me.releaseConnButton.Size = New System.Drawing.Size(75, 23)
        Me.releaseConnButton.TabIndex = 9
        Me.releaseConnButton.Text = "Release Connection"
        Me.releaseConnButton.UseVisualStyleBackColor = True
        '
        'notificationTextBox
        '
        Me.notificationTextBox.Location = New System.Drawing.Point(13, 241)
        Me.notificationTextBox.Name = "notificationTextBox"
        Me.notificationTextBox.Size = New System.Drawing.Size(526, 20)
        Me.notificationTextBox.TabIndex = 8
        '
        'openPoolButton
        '
        Me.openPoolButton.Location = New System.Drawing.Point(26, 43)
        Me.openPoolButton.Name = "openPoolButton"
        Me.openPoolButton.Size = New System.Drawing.Size(75, 23)
        Me.openPoolButton.TabIndex = 7
        Me.openPoolButton.Text = "Open Pool"
        Me.openPoolButton.UseVisualStyleBackColor = True
        '
        'getConnButton
        '
        Me.getConnButton.Location = New System.Drawing.Point(26, 72)
        Me.getConnButton.Name = "getConnButton"
        Me.getConnButton.Size = New System.Drawing.Size(75, 23)
        Me.getConnButton.TabIndex = 6
        Me.getConnButton.Text = "Get Connection"
        Me.getConnButton.UseVisualStyleBackColor = True
        '
        'makePoolButton
        '
        Me.makePoolButton.Location = New System.Drawing.Point(25, 13)
        Me.makePoolButton.Name = "makePoolButton"
        Me.makePoolButton.Size = New System.Drawing.Size(75, 23)
        Me.makePoolButton.TabIndex = 5
        Me.makePoolButton.Text = "Make Pool"
        Me.makePoolButton.UseVisualStyleBackColor = True
        '
        'Form2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(816, 514)
        Me.Controls.Add(Me.releaseConnButton)
        Me.Controls.Add(Me.notificationTextBox)
        Me.Controls.Add(Me.openPoolButton)
        Me.Controls.Add(Me.getConnButton)
        Me.Controls.Add(Me.makePoolButton)
        Me.Name = "Form2"
        Me.Text = "Form2"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents releaseConnButton As System.Windows.Forms.Button
    Private WithEvents notificationTextBox As System.Windows.Forms.TextBox
    Private WithEvents openPoolButton As System.Windows.Forms.Button
    Private WithEvents getConnButton As System.Windows.Forms.Button
    Private WithEvents makePoolButton As System.Windows.Forms.Button
End Class
