<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fInputBox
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
        Me.lPrompt = New System.Windows.Forms.Label()
        Me.bOK = New System.Windows.Forms.Button()
        Me.bCancel = New System.Windows.Forms.Button()
        Me.tInputBox = New System.Windows.Forms.TextBox()
        Me.cCheckBoxHidden = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'lPrompt
        '
        Me.lPrompt.AutoSize = True
        Me.lPrompt.Location = New System.Drawing.Point(19, 9)
        Me.lPrompt.Name = "lPrompt"
        Me.lPrompt.Size = New System.Drawing.Size(95, 13)
        Me.lPrompt.TabIndex = 0
        Me.lPrompt.Text = "tDefaultInputText1"
        '
        'bOK
        '
        Me.bOK.Location = New System.Drawing.Point(273, 102)
        Me.bOK.Name = "bOK"
        Me.bOK.Size = New System.Drawing.Size(120, 36)
        Me.bOK.TabIndex = 1
        Me.bOK.Text = "OK"
        Me.bOK.UseVisualStyleBackColor = True
        '
        'bCancel
        '
        Me.bCancel.Location = New System.Drawing.Point(130, 102)
        Me.bCancel.Name = "bCancel"
        Me.bCancel.Size = New System.Drawing.Size(122, 35)
        Me.bCancel.TabIndex = 2
        Me.bCancel.Text = "Cancel"
        Me.bCancel.UseVisualStyleBackColor = True
        '
        'tInputBox
        '
        Me.tInputBox.AcceptsReturn = True
        Me.tInputBox.Location = New System.Drawing.Point(22, 67)
        Me.tInputBox.Name = "tInputBox"
        Me.tInputBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tInputBox.Size = New System.Drawing.Size(371, 20)
        Me.tInputBox.TabIndex = 1
        '
        'cCheckBoxHidden
        '
        Me.cCheckBoxHidden.AutoSize = True
        Me.cCheckBoxHidden.Location = New System.Drawing.Point(22, 102)
        Me.cCheckBoxHidden.Name = "cCheckBoxHidden"
        Me.cCheckBoxHidden.Size = New System.Drawing.Size(48, 17)
        Me.cCheckBoxHidden.TabIndex = 3
        Me.cCheckBoxHidden.Text = "Hide"
        Me.cCheckBoxHidden.UseVisualStyleBackColor = True
        '
        'fInputBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(416, 161)
        Me.Controls.Add(Me.cCheckBoxHidden)
        Me.Controls.Add(Me.tInputBox)
        Me.Controls.Add(Me.bCancel)
        Me.Controls.Add(Me.bOK)
        Me.Controls.Add(Me.lPrompt)
        Me.Name = "fInputBox"
        Me.Text = "tDefaultFormTitle"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lPrompt As System.Windows.Forms.Label
    Friend WithEvents bOK As System.Windows.Forms.Button
    Friend WithEvents bCancel As System.Windows.Forms.Button
    Friend WithEvents tInputBox As System.Windows.Forms.TextBox
    Friend WithEvents cCheckBoxHidden As System.Windows.Forms.CheckBox
End Class
