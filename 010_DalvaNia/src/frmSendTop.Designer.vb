<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSendTop
    Inherits AddinExpress.OL.ADXOlForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lblCaseNumber = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnSelectAssociates = New System.Windows.Forms.Button()
        Me.btnSelectAttachments = New System.Windows.Forms.Button()
        Me.btnSelectCase = New System.Windows.Forms.Button()
        Me.LinkLabel2 = New System.Windows.Forms.LinkLabel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblMatterDescription = New System.Windows.Forms.Label()
        Me.lblClientName = New System.Windows.Forms.Label()
        Me.tmrBringToFront = New System.Windows.Forms.Timer(Me.components)
        Me.ElementHost1 = New System.Windows.Forms.Integration.ElementHost()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblCaseNumber
        '
        Me.lblCaseNumber.AutoSize = True
        Me.lblCaseNumber.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCaseNumber.Location = New System.Drawing.Point(61, 7)
        Me.lblCaseNumber.Name = "lblCaseNumber"
        Me.lblCaseNumber.Size = New System.Drawing.Size(107, 14)
        Me.lblCaseNumber.TabIndex = 6
        Me.lblCaseNumber.Text = "No case selected"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.ElementHost1)
        Me.Panel1.Controls.Add(Me.btnSelectAssociates)
        Me.Panel1.Controls.Add(Me.btnSelectAttachments)
        Me.Panel1.Controls.Add(Me.btnSelectCase)
        Me.Panel1.Controls.Add(Me.LinkLabel2)
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.lblMatterDescription)
        Me.Panel1.Controls.Add(Me.lblClientName)
        Me.Panel1.Controls.Add(Me.lblCaseNumber)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(752, 68)
        Me.Panel1.TabIndex = 8
        '
        'btnSelectAssociates
        '
        Me.btnSelectAssociates.FlatAppearance.BorderSize = 0
        Me.btnSelectAssociates.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSelectAssociates.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.btnSelectAssociates.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.btnSelectAssociates.Location = New System.Drawing.Point(474, 4)
        Me.btnSelectAssociates.Margin = New System.Windows.Forms.Padding(0)
        Me.btnSelectAssociates.Name = "btnSelectAssociates"
        Me.btnSelectAssociates.Size = New System.Drawing.Size(118, 22)
        Me.btnSelectAssociates.TabIndex = 20
        Me.btnSelectAssociates.Text = "Select Associates"
        Me.btnSelectAssociates.UseVisualStyleBackColor = True
        '
        'btnSelectAttachments
        '
        Me.btnSelectAttachments.FlatAppearance.BorderSize = 0
        Me.btnSelectAttachments.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSelectAttachments.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.btnSelectAttachments.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.btnSelectAttachments.Location = New System.Drawing.Point(362, 4)
        Me.btnSelectAttachments.Margin = New System.Windows.Forms.Padding(0)
        Me.btnSelectAttachments.Name = "btnSelectAttachments"
        Me.btnSelectAttachments.Size = New System.Drawing.Size(108, 22)
        Me.btnSelectAttachments.TabIndex = 19
        Me.btnSelectAttachments.Text = "Select Attachments"
        Me.btnSelectAttachments.UseVisualStyleBackColor = True
        '
        'btnSelectCase
        '
        Me.btnSelectCase.FlatAppearance.BorderSize = 0
        Me.btnSelectCase.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSelectCase.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.btnSelectCase.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.btnSelectCase.Location = New System.Drawing.Point(198, 4)
        Me.btnSelectCase.Margin = New System.Windows.Forms.Padding(0)
        Me.btnSelectCase.Name = "btnSelectCase"
        Me.btnSelectCase.Size = New System.Drawing.Size(155, 22)
        Me.btnSelectCase.TabIndex = 18
        Me.btnSelectCase.Text = "Click to select case"
        Me.btnSelectCase.UseVisualStyleBackColor = True
        '
        'LinkLabel2
        '
        Me.LinkLabel2.AutoSize = True
        Me.LinkLabel2.LinkColor = System.Drawing.Color.RoyalBlue
        Me.LinkLabel2.Location = New System.Drawing.Point(601, 8)
        Me.LinkLabel2.Name = "LinkLabel2"
        Me.LinkLabel2.Size = New System.Drawing.Size(31, 13)
        Me.LinkLabel2.TabIndex = 17
        Me.LinkLabel2.TabStop = True
        Me.LinkLabel2.Text = "Clear"
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(4, 6)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(56, 56)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 16
        Me.PictureBox1.TabStop = False
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Navy
        Me.Label2.Location = New System.Drawing.Point(649, 4)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 25)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "Evlavel"
        '
        'lblMatterDescription
        '
        Me.lblMatterDescription.AutoSize = True
        Me.lblMatterDescription.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMatterDescription.ForeColor = System.Drawing.Color.RoyalBlue
        Me.lblMatterDescription.Location = New System.Drawing.Point(61, 51)
        Me.lblMatterDescription.Name = "lblMatterDescription"
        Me.lblMatterDescription.Size = New System.Drawing.Size(15, 14)
        Me.lblMatterDescription.TabIndex = 10
        Me.lblMatterDescription.Text = "*"
        '
        'lblClientName
        '
        Me.lblClientName.AutoSize = True
        Me.lblClientName.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClientName.ForeColor = System.Drawing.Color.RoyalBlue
        Me.lblClientName.Location = New System.Drawing.Point(61, 30)
        Me.lblClientName.Name = "lblClientName"
        Me.lblClientName.Size = New System.Drawing.Size(15, 14)
        Me.lblClientName.TabIndex = 9
        Me.lblClientName.Text = "*"
        '
        'tmrBringToFront
        '
        Me.tmrBringToFront.Interval = 300
        '
        'ElementHost1
        '
        Me.ElementHost1.Location = New System.Drawing.Point(4, 6)
        Me.ElementHost1.Name = "ElementHost1"
        Me.ElementHost1.Size = New System.Drawing.Size(56, 56)
        Me.ElementHost1.TabIndex = 21
        Me.ElementHost1.Text = "ElementHost1"
        Me.ElementHost1.Child = Nothing
        '
        'frmSendTop
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(752, 68)
        Me.Controls.Add(Me.Panel1)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "frmSendTop"
        Me.Text = "frmSendTop"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents lblCaseNumber As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Private WithEvents lblClientName As System.Windows.Forms.Label
    Private WithEvents lblMatterDescription As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents LinkLabel2 As System.Windows.Forms.LinkLabel
    Friend WithEvents tmrBringToFront As System.Windows.Forms.Timer
    Friend WithEvents btnSelectCase As System.Windows.Forms.Button
    Friend WithEvents btnSelectAttachments As System.Windows.Forms.Button
    Friend WithEvents btnSelectAssociates As System.Windows.Forms.Button
    Friend WithEvents ElementHost1 As System.Windows.Forms.Integration.ElementHost
End Class
