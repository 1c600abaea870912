<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fHelp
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fHelp))
        Me.bOK = New System.Windows.Forms.Button()
        Me.lTemplatesFolderInternet = New System.Windows.Forms.LinkLabel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lWww = New System.Windows.Forms.LinkLabel()
        Me.lShop = New System.Windows.Forms.LinkLabel()
        Me.lBasicTemplate = New System.Windows.Forms.LinkLabel()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'bOK
        '
        pv1 = psApplSelbezaName
        Me.bOK.Location = New System.Drawing.Point(440, 210)
        Me.bOK.Name = "bOK"
        Me.bOK.Size = New System.Drawing.Size(89, 33)
        Me.bOK.TabIndex = 0
        Me.bOK.Text = "OK"
        Me.bOK.UseVisualStyleBackColor = True
        '
        'lTemplatesFolderInternet
        '
        Me.lTemplatesFolderInternet.AutoSize = True
        Me.lTemplatesFolderInternet.Location = New System.Drawing.Point(38, 187)
        Me.lTemplatesFolderInternet.Name = "lTemplatesFolderInternet"
        Me.lTemplatesFolderInternet.Size = New System.Drawing.Size(263, 13)
        Me.lTemplatesFolderInternet.TabIndex = 2
        Me.lTemplatesFolderInternet.TabStop = True
        psEN = "Samples, templates, ABC... folder - download a sample"
        psPL = "Przykłady, szablony, folder ABC...  - pobierz przykład"
        Me.lTemplatesFolderInternet.Text = FMB()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label1.Location = New System.Drawing.Point(36, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(230, 25)
        Me.Label1.TabIndex = 3
        psEN = "Welcome to {{pv1}}"
        psPL = "Witamy w {{pv1}}"
        Me.Label1.Text = FMB()
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(492, 21)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(37, 37)
        Me.PictureBox1.TabIndex = 4
        Me.PictureBox1.TabStop = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(38, 45)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(214, 13)
        Me.Label3.TabIndex = 7
        psEN = "The world's first Worksheet Object Manager"
        psPL = "Pierwszy na świecie Arkuszowy Menedżer Obiektów"
        Me.Label3.Text = FMB()
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(41, 77)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(488, 77)
        Me.Label5.TabIndex = 9
        psEN = "LabelBox to fill with text"
        psPL = "Wypełnij pole tekstowe"
        Me.Label5.Text = FMB()
        '
        'lWww
        '
        Me.lWww.AutoSize = True
        Me.lWww.Location = New System.Drawing.Point(39, 210)
        Me.lWww.Name = "lWww"
        Me.lWww.Size = New System.Drawing.Size(144, 13)
        Me.lWww.TabIndex = 6
        Me.lWww.TabStop = True
        psEN = "Learn more ({{pv1}} www)"
        psPL = "Dowiedz się więcej na www ({{pv1}})"
        Me.lWww.Text = FMB()
        '
        'lShop
        '
        Me.lShop.AutoSize = True
        Me.lShop.Location = New System.Drawing.Point(38, 230)
        Me.lShop.Name = "lShop"
        Me.lShop.Size = New System.Drawing.Size(198, 13)
        Me.lShop.TabIndex = 10
        Me.lShop.TabStop = True
        psEN = "Do register {{pv1}}!"
        psPL = "Zarejestruj {{pv1}}!"
        Me.lShop.Text = FMB()
        '
        'lBasicTemplate
        '
        Me.lBasicTemplate.AutoSize = True
        Me.lBasicTemplate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lBasicTemplate.Location = New System.Drawing.Point(38, 163)
        Me.lBasicTemplate.Name = "lBasicTemplate"
        Me.lBasicTemplate.Size = New System.Drawing.Size(214, 13)
        Me.lBasicTemplate.TabIndex = 2
        Me.lBasicTemplate.TabStop = True
        psEN = "{{pv1}}'s BASIC template (Begin!)"
        psPL = "Szablon PODSTAWOWY {{pv1}} (Rozpocznij!)"
        Me.lBasicTemplate.Text = FMB()
        '
        'fHelp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(576, 265)
        Me.Controls.Add(Me.lShop)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lWww)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lBasicTemplate)
        Me.Controls.Add(Me.lTemplatesFolderInternet)
        Me.Controls.Add(Me.bOK)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "fHelp"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "EvsaNia - (C) SELBEZA, 2016+ "
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents bOK As Button
    Friend WithEvents lTemplatesFolderInternet As LinkLabel
    Friend WithEvents Label1 As Label
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents lWww As LinkLabel
    Friend WithEvents lShop As LinkLabel
    Friend WithEvents lBasicTemplate As LinkLabel
End Class
