<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fmMain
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
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btn_enum = New System.Windows.Forms.Button()
        Me.btn_open = New System.Windows.Forms.Button()
        Me.btn_start = New System.Windows.Forms.Button()
        Me.btn_info = New System.Windows.Forms.Button()
        Me.cb_devices = New System.Windows.Forms.ComboBox()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.slb1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lb_gain = New System.Windows.Forms.Label()
        Me.lb_offset = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cb_mode = New System.Windows.Forms.ComboBox()
        Me.txb_exptime = New System.Windows.Forms.TextBox()
        Me.btn_exptime = New System.Windows.Forms.Button()
        Me.tb_gain = New System.Windows.Forms.TrackBar()
        Me.tb_offset = New System.Windows.Forms.TrackBar()
        Me.cb_fullscale = New System.Windows.Forms.ComboBox()
        Me.zg1 = New ZedGraph.ZedGraphControl()
        Me.Panel1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        CType(Me.tb_gain, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tb_offset, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.cb_devices)
        Me.Panel1.Controls.Add(Me.btn_info)
        Me.Panel1.Controls.Add(Me.btn_start)
        Me.Panel1.Controls.Add(Me.btn_open)
        Me.Panel1.Controls.Add(Me.btn_enum)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(667, 42)
        Me.Panel1.TabIndex = 0
        '
        'btn_enum
        '
        Me.btn_enum.Location = New System.Drawing.Point(12, 9)
        Me.btn_enum.Name = "btn_enum"
        Me.btn_enum.Size = New System.Drawing.Size(82, 25)
        Me.btn_enum.TabIndex = 0
        Me.btn_enum.Text = "EnumDevices"
        Me.btn_enum.UseVisualStyleBackColor = True
        '
        'btn_open
        '
        Me.btn_open.Location = New System.Drawing.Point(310, 9)
        Me.btn_open.Name = "btn_open"
        Me.btn_open.Size = New System.Drawing.Size(82, 25)
        Me.btn_open.TabIndex = 1
        Me.btn_open.Text = "Open Device"
        Me.btn_open.UseVisualStyleBackColor = True
        '
        'btn_start
        '
        Me.btn_start.Location = New System.Drawing.Point(398, 9)
        Me.btn_start.Name = "btn_start"
        Me.btn_start.Size = New System.Drawing.Size(82, 25)
        Me.btn_start.TabIndex = 2
        Me.btn_start.Text = "Start"
        Me.btn_start.UseVisualStyleBackColor = True
        '
        'btn_info
        '
        Me.btn_info.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btn_info.Location = New System.Drawing.Point(578, 9)
        Me.btn_info.Name = "btn_info"
        Me.btn_info.Size = New System.Drawing.Size(75, 23)
        Me.btn_info.TabIndex = 3
        Me.btn_info.Text = "Info"
        Me.btn_info.UseVisualStyleBackColor = True
        '
        'cb_devices
        '
        Me.cb_devices.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_devices.FormattingEnabled = True
        Me.cb_devices.Location = New System.Drawing.Point(100, 11)
        Me.cb_devices.Name = "cb_devices"
        Me.cb_devices.Size = New System.Drawing.Size(204, 21)
        Me.cb_devices.TabIndex = 4
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.slb1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 412)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(667, 22)
        Me.StatusStrip1.TabIndex = 1
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'slb1
        '
        Me.slb1.Name = "slb1"
        Me.slb1.Size = New System.Drawing.Size(88, 17)
        Me.slb1.Text = "USB Line Camera"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.cb_fullscale)
        Me.Panel2.Controls.Add(Me.tb_offset)
        Me.Panel2.Controls.Add(Me.tb_gain)
        Me.Panel2.Controls.Add(Me.btn_exptime)
        Me.Panel2.Controls.Add(Me.txb_exptime)
        Me.Panel2.Controls.Add(Me.cb_mode)
        Me.Panel2.Controls.Add(Me.Label7)
        Me.Panel2.Controls.Add(Me.Label6)
        Me.Panel2.Controls.Add(Me.lb_offset)
        Me.Panel2.Controls.Add(Me.lb_gain)
        Me.Panel2.Controls.Add(Me.Label3)
        Me.Panel2.Controls.Add(Me.Label2)
        Me.Panel2.Controls.Add(Me.Label1)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel2.Location = New System.Drawing.Point(0, 42)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(167, 370)
        Me.Panel2.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(34, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Mode"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 57)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(97, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Exposure Time [µs]"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 135)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(32, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Gain:"
        '
        'lb_gain
        '
        Me.lb_gain.AutoSize = True
        Me.lb_gain.Location = New System.Drawing.Point(50, 135)
        Me.lb_gain.Name = "lb_gain"
        Me.lb_gain.Size = New System.Drawing.Size(62, 13)
        Me.lb_gain.TabIndex = 3
        Me.lb_gain.Text = "0,0000 V/V"
        '
        'lb_offset
        '
        Me.lb_offset.AutoSize = True
        Me.lb_offset.Location = New System.Drawing.Point(50, 201)
        Me.lb_offset.Name = "lb_offset"
        Me.lb_offset.Size = New System.Drawing.Size(40, 13)
        Me.lb_offset.TabIndex = 4
        Me.lb_offset.Text = "0,0 mV"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 201)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(38, 13)
        Me.Label6.TabIndex = 5
        Me.Label6.Text = "Offset:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(12, 269)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(56, 13)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "Full Scale:"
        '
        'cb_mode
        '
        Me.cb_mode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_mode.FormattingEnabled = True
        Me.cb_mode.Items.AddRange(New Object() {"ONE_SHOT", "EXT_TRIGGER", "FREE_RUNNING"})
        Me.cb_mode.Location = New System.Drawing.Point(15, 28)
        Me.cb_mode.Name = "cb_mode"
        Me.cb_mode.Size = New System.Drawing.Size(140, 21)
        Me.cb_mode.TabIndex = 7
        '
        'txb_exptime
        '
        Me.txb_exptime.Location = New System.Drawing.Point(15, 73)
        Me.txb_exptime.Name = "txb_exptime"
        Me.txb_exptime.Size = New System.Drawing.Size(140, 20)
        Me.txb_exptime.TabIndex = 8
        Me.txb_exptime.Text = "10000"
        '
        'btn_exptime
        '
        Me.btn_exptime.Location = New System.Drawing.Point(15, 99)
        Me.btn_exptime.Name = "btn_exptime"
        Me.btn_exptime.Size = New System.Drawing.Size(75, 23)
        Me.btn_exptime.TabIndex = 9
        Me.btn_exptime.Text = "Set ExpTime"
        Me.btn_exptime.UseVisualStyleBackColor = True
        '
        'tb_gain
        '
        Me.tb_gain.LargeChange = 1
        Me.tb_gain.Location = New System.Drawing.Point(3, 151)
        Me.tb_gain.Maximum = 63
        Me.tb_gain.Name = "tb_gain"
        Me.tb_gain.Size = New System.Drawing.Size(152, 45)
        Me.tb_gain.TabIndex = 10
        Me.tb_gain.TickFrequency = 0
        Me.tb_gain.TickStyle = System.Windows.Forms.TickStyle.TopLeft
        '
        'tb_offset
        '
        Me.tb_offset.LargeChange = 1
        Me.tb_offset.Location = New System.Drawing.Point(3, 216)
        Me.tb_offset.Maximum = 255
        Me.tb_offset.Minimum = -255
        Me.tb_offset.Name = "tb_offset"
        Me.tb_offset.Size = New System.Drawing.Size(152, 45)
        Me.tb_offset.TabIndex = 11
        Me.tb_offset.TickFrequency = 0
        Me.tb_offset.TickStyle = System.Windows.Forms.TickStyle.TopLeft
        '
        'cb_fullscale
        '
        Me.cb_fullscale.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_fullscale.FormattingEnabled = True
        Me.cb_fullscale.Items.AddRange(New Object() {"2V", "4V"})
        Me.cb_fullscale.Location = New System.Drawing.Point(74, 266)
        Me.cb_fullscale.Name = "cb_fullscale"
        Me.cb_fullscale.Size = New System.Drawing.Size(81, 21)
        Me.cb_fullscale.TabIndex = 12
        '
        'zg1
        '
        Me.zg1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.zg1.Location = New System.Drawing.Point(167, 42)
        Me.zg1.Name = "zg1"
        Me.zg1.ScrollGrace = 0R
        Me.zg1.ScrollMaxX = 0R
        Me.zg1.ScrollMaxY = 0R
        Me.zg1.ScrollMaxY2 = 0R
        Me.zg1.ScrollMinX = 0R
        Me.zg1.ScrollMinY = 0R
        Me.zg1.ScrollMinY2 = 0R
        Me.zg1.Size = New System.Drawing.Size(500, 370)
        Me.zg1.TabIndex = 3
        '
        'fmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(667, 434)
        Me.Controls.Add(Me.zg1)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "fmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "USB Line Camera - VB2008 Example"
        Me.Panel1.ResumeLayout(False)
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        CType(Me.tb_gain, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tb_offset, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents cb_devices As System.Windows.Forms.ComboBox
    Friend WithEvents btn_info As System.Windows.Forms.Button
    Friend WithEvents btn_start As System.Windows.Forms.Button
    Friend WithEvents btn_open As System.Windows.Forms.Button
    Friend WithEvents btn_enum As System.Windows.Forms.Button
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents slb1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents lb_offset As System.Windows.Forms.Label
    Friend WithEvents lb_gain As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cb_mode As System.Windows.Forms.ComboBox
    Friend WithEvents tb_gain As System.Windows.Forms.TrackBar
    Friend WithEvents btn_exptime As System.Windows.Forms.Button
    Friend WithEvents txb_exptime As System.Windows.Forms.TextBox
    Friend WithEvents tb_offset As System.Windows.Forms.TrackBar
    Friend WithEvents cb_fullscale As System.Windows.Forms.ComboBox
    Friend WithEvents zg1 As ZedGraph.ZedGraphControl

End Class
