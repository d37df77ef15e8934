<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmBootload
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public CommonDialog1Open As System.Windows.Forms.OpenFileDialog
	Public CommonDialog1Save As System.Windows.Forms.SaveFileDialog
	Public WithEvents ImageList2 As System.Windows.Forms.ImageList
	Public WithEvents OpenFile As System.Windows.Forms.ToolStripButton
	Public WithEvents Connect As System.Windows.Forms.ToolStripButton
	Public WithEvents Write As System.Windows.Forms.ToolStripButton
	Public WithEvents Run As System.Windows.Forms.ToolStripButton
	Public WithEvents Toolbar1 As System.Windows.Forms.ToolStrip
	Public WithEvents _StatusBar1_Panel1 As System.Windows.Forms.ToolStripStatusLabel
	Public WithEvents _StatusBar1_Panel2 As System.Windows.Forms.ToolStripStatusLabel
	Public WithEvents _StatusBar1_Panel3 As System.Windows.Forms.ToolStripStatusLabel
	Public WithEvents _StatusBar1_Panel4 As System.Windows.Forms.ToolStripStatusLabel
	Public WithEvents StatusBar1 As System.Windows.Forms.StatusStrip
	Public WithEvents Label1 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
Me.components = New System.ComponentModel.Container
Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBootload))

Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
Me.CommonDialog1Open = New System.Windows.Forms.OpenFileDialog
Me.CommonDialog1Save = New System.Windows.Forms.SaveFileDialog
Me.ImageList2 = New System.Windows.Forms.ImageList(components)
Me.Toolbar1 = New System.Windows.Forms.ToolStrip
Me.Connect = New System.Windows.Forms.ToolStripButton
Me.OpenFile = New System.Windows.Forms.ToolStripButton
Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
Me.Write = New System.Windows.Forms.ToolStripButton
Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
Me.Run = New System.Windows.Forms.ToolStripButton
Me.StatusBar1 = New System.Windows.Forms.StatusStrip
Me._StatusBar1_Panel1 = New System.Windows.Forms.ToolStripStatusLabel
Me._StatusBar1_Panel2 = New System.Windows.Forms.ToolStripStatusLabel
Me._StatusBar1_Panel3 = New System.Windows.Forms.ToolStripStatusLabel
Me._StatusBar1_Panel4 = New System.Windows.Forms.ToolStripStatusLabel
Me.Label1 = New System.Windows.Forms.Label
Me.Label2 = New System.Windows.Forms.Label
Me.Toolbar1.SuspendLayout()
Me.StatusBar1.SuspendLayout()
Me.SuspendLayout()
'
'ToolTip1
'
Me.ToolTip1.AutoPopDelay = 1000
Me.ToolTip1.InitialDelay = 500
Me.ToolTip1.IsBalloon = True
Me.ToolTip1.ReshowDelay = 100
Me.ToolTip1.UseFading = False
'
'CommonDialog1Open
'
Me.CommonDialog1Open.ReadOnlyChecked = True
'
'ImageList2
'
Me.ImageList2.ImageStream = CType(resources.GetObject("ImageList2.ImageStream"), System.Windows.Forms.ImageListStreamer)
Me.ImageList2.TransparentColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer))
Me.ImageList2.Images.SetKeyName(0, "")
Me.ImageList2.Images.SetKeyName(1, "")
Me.ImageList2.Images.SetKeyName(2, "")
Me.ImageList2.Images.SetKeyName(3, "")
Me.ImageList2.Images.SetKeyName(4, "")
Me.ImageList2.Images.SetKeyName(5, "")
Me.ImageList2.Images.SetKeyName(6, "")
Me.ImageList2.Images.SetKeyName(7, "")
Me.ImageList2.Images.SetKeyName(8, "")
Me.ImageList2.Images.SetKeyName(9, "")
'
'Toolbar1
'
Me.Toolbar1.Dock = System.Windows.Forms.DockStyle.None
Me.Toolbar1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
Me.Toolbar1.ImageList = Me.ImageList2
Me.Toolbar1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Connect, Me.OpenFile, Me.ToolStripSeparator1, Me.Write, Me.ToolStripSeparator2, Me.Run})
Me.Toolbar1.Location = New System.Drawing.Point(12, 0)
Me.Toolbar1.Name = "Toolbar1"
Me.Toolbar1.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
Me.Toolbar1.Size = New System.Drawing.Size(87, 25)
Me.Toolbar1.TabIndex = 4
'
'Connect
'
Me.Connect.AutoSize = False
Me.Connect.CheckOnClick = True
Me.Connect.ImageIndex = 5
Me.Connect.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
Me.Connect.Name = "Connect"
Me.Connect.Size = New System.Drawing.Size(24, 22)
Me.Connect.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
Me.Connect.ToolTipText = "Connect to Device"
'
'OpenFile
'
Me.OpenFile.AutoSize = False
Me.OpenFile.Enabled = False
Me.OpenFile.ImageIndex = 0
Me.OpenFile.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
Me.OpenFile.Name = "OpenFile"
Me.OpenFile.Size = New System.Drawing.Size(24, 22)
Me.OpenFile.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
Me.OpenFile.ToolTipText = "Open HEX File"
Me.OpenFile.Visible = False
'
'ToolStripSeparator1
'
Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
'
'Write
'
Me.Write.AutoSize = False
Me.Write.ImageIndex = 6
Me.Write.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
Me.Write.Name = "Write"
Me.Write.Size = New System.Drawing.Size(24, 22)
Me.Write.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
Me.Write.ToolTipText = "Write Device"
'
'ToolStripSeparator2
'
Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
'
'Run
'
Me.Run.AutoSize = False
Me.Run.ImageIndex = 9
Me.Run.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
Me.Run.Name = "Run"
Me.Run.Size = New System.Drawing.Size(24, 22)
Me.Run.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
Me.Run.ToolTipText = "Normal Execution Mode"
'
'StatusBar1
'
Me.StatusBar1.AutoSize = False
Me.StatusBar1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me._StatusBar1_Panel1, Me._StatusBar1_Panel2, Me._StatusBar1_Panel3, Me._StatusBar1_Panel4})
Me.StatusBar1.Location = New System.Drawing.Point(0, 244)
Me.StatusBar1.Name = "StatusBar1"
Me.StatusBar1.Padding = New System.Windows.Forms.Padding(1, 0, 21, 0)
Me.StatusBar1.Size = New System.Drawing.Size(828, 34)
Me.StatusBar1.SizingGrip = False
Me.StatusBar1.Stretch = False
Me.StatusBar1.TabIndex = 0
Me.StatusBar1.UseWaitCursor = True
'
'_StatusBar1_Panel1
'
Me._StatusBar1_Panel1.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
Me._StatusBar1_Panel1.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
Me._StatusBar1_Panel1.Margin = New System.Windows.Forms.Padding(0)
Me._StatusBar1_Panel1.Name = "_StatusBar1_Panel1"
Me._StatusBar1_Panel1.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
Me._StatusBar1_Panel1.Size = New System.Drawing.Size(624, 34)
Me._StatusBar1_Panel1.Spring = True
Me._StatusBar1_Panel1.Text = "Status"
Me._StatusBar1_Panel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
'
'_StatusBar1_Panel2
'
Me._StatusBar1_Panel2.AutoSize = False
Me._StatusBar1_Panel2.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
Me._StatusBar1_Panel2.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
Me._StatusBar1_Panel2.Margin = New System.Windows.Forms.Padding(0)
Me._StatusBar1_Panel2.Name = "_StatusBar1_Panel2"
Me._StatusBar1_Panel2.Padding = New System.Windows.Forms.Padding(2, 0, 2, 0)
Me._StatusBar1_Panel2.Size = New System.Drawing.Size(30, 34)
Me._StatusBar1_Panel2.Text = "  "
Me._StatusBar1_Panel2.ToolTipText = "Bootloader version."
'
'_StatusBar1_Panel3
'
Me._StatusBar1_Panel3.AutoSize = False
Me._StatusBar1_Panel3.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
Me._StatusBar1_Panel3.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
Me._StatusBar1_Panel3.Margin = New System.Windows.Forms.Padding(0)
Me._StatusBar1_Panel3.Name = "_StatusBar1_Panel3"
Me._StatusBar1_Panel3.Padding = New System.Windows.Forms.Padding(2, 0, 2, 0)
Me._StatusBar1_Panel3.Size = New System.Drawing.Size(102, 34)
Me._StatusBar1_Panel3.Text = "  "
Me._StatusBar1_Panel3.ToolTipText = "PIC device, right click to select."
'
'_StatusBar1_Panel4
'
Me._StatusBar1_Panel4.AutoSize = False
Me._StatusBar1_Panel4.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
Me._StatusBar1_Panel4.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
Me._StatusBar1_Panel4.Margin = New System.Windows.Forms.Padding(0)
Me._StatusBar1_Panel4.Name = "_StatusBar1_Panel4"
Me._StatusBar1_Panel4.Padding = New System.Windows.Forms.Padding(2, 0, 2, 0)
Me._StatusBar1_Panel4.Size = New System.Drawing.Size(50, 34)
Me._StatusBar1_Panel4.Text = "               "
Me._StatusBar1_Panel4.ToolTipText = "Right click to change COM port."
'
'Label1
'
Me.Label1.BackColor = System.Drawing.SystemColors.Control
Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
Me.Label1.Location = New System.Drawing.Point(8, 72)
Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
Me.Label1.Name = "Label1"
Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.Label1.Size = New System.Drawing.Size(665, 60)
Me.Label1.TabIndex = 5
Me.Label1.Text = "Connect CYLETRA instrument via USB cable, then click 'Connect to Device'"
'
'Label2
'
Me.Label2.BackColor = System.Drawing.SystemColors.Control
Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
Me.Label2.Location = New System.Drawing.Point(8, 122)
Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
Me.Label2.Name = "Label2"
Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.Label2.Size = New System.Drawing.Size(665, 33)
Me.Label2.TabIndex = 6
Me.Label2.Text = "If you want to proceed, then click 'Write Device'"
'
'frmBootload
'
Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
Me.BackColor = System.Drawing.SystemColors.Control
Me.ClientSize = New System.Drawing.Size(828, 278)
Me.Controls.Add(Me.Label2)
Me.Controls.Add(Me.Toolbar1)
Me.Controls.Add(Me.StatusBar1)
Me.Controls.Add(Me.Label1)
Me.Cursor = System.Windows.Forms.Cursors.Default
Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
Me.Location = New System.Drawing.Point(11, 30)
Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
Me.MaximizeBox = False
Me.Name = "frmBootload"
Me.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.Text = "CYLETRA Programmer   V1.24"
Me.Toolbar1.ResumeLayout(False)
Me.Toolbar1.PerformLayout()
Me.StatusBar1.ResumeLayout(False)
Me.StatusBar1.PerformLayout()
Me.ResumeLayout(False)
Me.PerformLayout()

End Sub
	Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
	Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents Label2 As System.Windows.Forms.Label
#End Region
End Class
