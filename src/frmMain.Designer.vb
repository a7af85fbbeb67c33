<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.bttUndo = New System.Windows.Forms.Button()
        Me.lblMd5 = New System.Windows.Forms.Label()
        Me.bttCheck = New System.Windows.Forms.Button()
        Me.bttSave = New System.Windows.Forms.Button()
        Me.bttReload = New System.Windows.Forms.Button()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Multiline = True
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(1008, 730)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.TabPage1.Controls.Add(Me.Panel1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(1000, 704)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Main Page"
        '
        'Panel1
        '
        Me.Panel1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.GroupBox1)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Location = New System.Drawing.Point(169, 103)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(662, 499)
        Me.Panel1.TabIndex = 6
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(454, 108)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(205, 25)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Stop using CPU!"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.bttUndo)
        Me.GroupBox1.Controls.Add(Me.lblMd5)
        Me.GroupBox1.Controls.Add(Me.bttCheck)
        Me.GroupBox1.Controls.Add(Me.bttSave)
        Me.GroupBox1.Controls.Add(Me.bttReload)
        Me.GroupBox1.Location = New System.Drawing.Point(70, 173)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(523, 323)
        Me.GroupBox1.TabIndex = 6
        Me.GroupBox1.TabStop = False
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 72.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(0, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(662, 108)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "SFC"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'bttUndo
        '
        Me.bttUndo.Location = New System.Drawing.Point(139, 120)
        Me.bttUndo.Name = "bttUndo"
        Me.bttUndo.Size = New System.Drawing.Size(244, 30)
        Me.bttUndo.TabIndex = 11
        Me.bttUndo.Text = "U N D O"
        Me.bttUndo.UseVisualStyleBackColor = True
        '
        'lblMd5
        '
        Me.lblMd5.Location = New System.Drawing.Point(6, 51)
        Me.lblMd5.Name = "lblMd5"
        Me.lblMd5.Size = New System.Drawing.Size(511, 30)
        Me.lblMd5.TabIndex = 10
        Me.lblMd5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'bttCheck
        '
        Me.bttCheck.Location = New System.Drawing.Point(139, 209)
        Me.bttCheck.Name = "bttCheck"
        Me.bttCheck.Size = New System.Drawing.Size(244, 30)
        Me.bttCheck.TabIndex = 9
        Me.bttCheck.Text = "R E C H E C K"
        Me.bttCheck.UseVisualStyleBackColor = True
        '
        'bttSave
        '
        Me.bttSave.Location = New System.Drawing.Point(139, 84)
        Me.bttSave.Name = "bttSave"
        Me.bttSave.Size = New System.Drawing.Size(244, 30)
        Me.bttSave.TabIndex = 8
        Me.bttSave.Text = "S A V E"
        Me.bttSave.UseVisualStyleBackColor = True
        '
        'bttReload
        '
        Me.bttReload.Location = New System.Drawing.Point(139, 173)
        Me.bttReload.Name = "bttReload"
        Me.bttReload.Size = New System.Drawing.Size(244, 30)
        Me.bttReload.TabIndex = 7
        Me.bttReload.Text = "R E L O A D"
        Me.bttReload.UseVisualStyleBackColor = True
        '
        'ToolTip1
        '
        Me.ToolTip1.AutomaticDelay = 250
        Me.ToolTip1.AutoPopDelay = 5000
        Me.ToolTip1.InitialDelay = 250
        Me.ToolTip1.ReshowDelay = 50
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1008, 730)
        Me.Controls.Add(Me.TabControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents bttUndo As System.Windows.Forms.Button
    Friend WithEvents lblMd5 As System.Windows.Forms.Label
    Friend WithEvents bttCheck As System.Windows.Forms.Button
    Friend WithEvents bttSave As System.Windows.Forms.Button
    Friend WithEvents bttReload As System.Windows.Forms.Button

End Class
