<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSample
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
        Me.pnlConnect = New System.Windows.Forms.Panel()
        Me.lblRomVersion = New System.Windows.Forms.Label()
        Me.lblSdkVersion = New System.Windows.Forms.Label()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.cbxBaudrate = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cbxPort = New System.Windows.Forms.ComboBox()
        Me.pnlItems = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnLoad = New System.Windows.Forms.Button()
        Me.btnSet = New System.Windows.Forms.Button()
        Me.btnGet = New System.Windows.Forms.Button()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.btnEditParsing = New System.Windows.Forms.Button()
        Me.rtbParsingOutput = New System.Windows.Forms.RichTextBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cbxTrack3Decode = New System.Windows.Forms.ComboBox()
        Me.rtbTrack3ES = New System.Windows.Forms.RichTextBox()
        Me.rtbTrack3SS = New System.Windows.Forms.RichTextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.cbxTrack2Decode = New System.Windows.Forms.ComboBox()
        Me.rtbTrack2ES = New System.Windows.Forms.RichTextBox()
        Me.rtbTrack2SS = New System.Windows.Forms.RichTextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cbxTrack1Decode = New System.Windows.Forms.ComboBox()
        Me.rtbTrack1ES = New System.Windows.Forms.RichTextBox()
        Me.rtbTrack1SS = New System.Windows.Forms.RichTextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.chkNeverShutdown = New System.Windows.Forms.CheckBox()
        Me.nudShutdownTime = New System.Windows.Forms.NumericUpDown()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.cbxSequence = New System.Windows.Forms.ComboBox()
        Me.cbxVolume = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.rtbLog = New System.Windows.Forms.RichTextBox()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.pnlConnect.SuspendLayout()
        Me.pnlItems.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.Panel4.SuspendLayout()
        CType(Me.nudShutdownTime, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlConnect
        '
        Me.pnlConnect.Controls.Add(Me.lblRomVersion)
        Me.pnlConnect.Controls.Add(Me.lblSdkVersion)
        Me.pnlConnect.Controls.Add(Me.btnConnect)
        Me.pnlConnect.Controls.Add(Me.cbxBaudrate)
        Me.pnlConnect.Controls.Add(Me.Label2)
        Me.pnlConnect.Controls.Add(Me.Label1)
        Me.pnlConnect.Controls.Add(Me.cbxPort)
        Me.pnlConnect.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlConnect.Location = New System.Drawing.Point(0, 447)
        Me.pnlConnect.Name = "pnlConnect"
        Me.pnlConnect.Size = New System.Drawing.Size(581, 70)
        Me.pnlConnect.TabIndex = 2
        '
        'lblRomVersion
        '
        Me.lblRomVersion.AutoSize = True
        Me.lblRomVersion.Location = New System.Drawing.Point(308, 12)
        Me.lblRomVersion.Name = "lblRomVersion"
        Me.lblRomVersion.Size = New System.Drawing.Size(73, 12)
        Me.lblRomVersion.TabIndex = 8
        Me.lblRomVersion.Text = "ROM Version:"
        '
        'lblSdkVersion
        '
        Me.lblSdkVersion.AutoSize = True
        Me.lblSdkVersion.Location = New System.Drawing.Point(12, 12)
        Me.lblSdkVersion.Name = "lblSdkVersion"
        Me.lblSdkVersion.Size = New System.Drawing.Size(69, 12)
        Me.lblSdkVersion.TabIndex = 7
        Me.lblSdkVersion.Text = "SDK Version:"
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(473, 33)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(98, 25)
        Me.btnConnect.TabIndex = 6
        Me.btnConnect.Text = "Connect"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'cbxBaudrate
        '
        Me.cbxBaudrate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxBaudrate.Enabled = False
        Me.cbxBaudrate.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cbxBaudrate.FormattingEnabled = True
        Me.cbxBaudrate.Location = New System.Drawing.Point(367, 36)
        Me.cbxBaudrate.Name = "cbxBaudrate"
        Me.cbxBaudrate.Size = New System.Drawing.Size(100, 20)
        Me.cbxBaudrate.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(308, 41)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 12)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Baudrate :"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 41)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(30, 12)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Port :"
        '
        'cbxPort
        '
        Me.cbxPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxPort.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cbxPort.FormattingEnabled = True
        Me.cbxPort.Location = New System.Drawing.Point(48, 36)
        Me.cbxPort.Name = "cbxPort"
        Me.cbxPort.Size = New System.Drawing.Size(247, 20)
        Me.cbxPort.TabIndex = 1
        '
        'pnlItems
        '
        Me.pnlItems.Controls.Add(Me.Panel1)
        Me.pnlItems.Controls.Add(Me.Panel3)
        Me.pnlItems.Controls.Add(Me.GroupBox3)
        Me.pnlItems.Controls.Add(Me.GroupBox2)
        Me.pnlItems.Controls.Add(Me.GroupBox1)
        Me.pnlItems.Controls.Add(Me.Panel4)
        Me.pnlItems.Controls.Add(Me.Panel2)
        Me.pnlItems.Controls.Add(Me.rtbLog)
        Me.pnlItems.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlItems.Enabled = False
        Me.pnlItems.Location = New System.Drawing.Point(0, 0)
        Me.pnlItems.Name = "pnlItems"
        Me.pnlItems.Size = New System.Drawing.Size(581, 447)
        Me.pnlItems.TabIndex = 3
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnSave)
        Me.Panel1.Controls.Add(Me.btnLoad)
        Me.Panel1.Controls.Add(Me.btnSet)
        Me.Panel1.Controls.Add(Me.btnGet)
        Me.Panel1.Controls.Add(Me.Label15)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 409)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(581, 36)
        Me.Panel1.TabIndex = 18
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(331, 6)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(55, 23)
        Me.btnSave.TabIndex = 17
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnLoad
        '
        Me.btnLoad.Location = New System.Drawing.Point(392, 6)
        Me.btnLoad.Name = "btnLoad"
        Me.btnLoad.Size = New System.Drawing.Size(55, 23)
        Me.btnLoad.TabIndex = 16
        Me.btnLoad.Text = "Load"
        Me.btnLoad.UseVisualStyleBackColor = True
        '
        'btnSet
        '
        Me.btnSet.Location = New System.Drawing.Point(514, 6)
        Me.btnSet.Name = "btnSet"
        Me.btnSet.Size = New System.Drawing.Size(55, 23)
        Me.btnSet.TabIndex = 14
        Me.btnSet.Text = "Set"
        Me.btnSet.UseVisualStyleBackColor = True
        '
        'btnGet
        '
        Me.btnGet.Location = New System.Drawing.Point(453, 6)
        Me.btnGet.Name = "btnGet"
        Me.btnGet.Size = New System.Drawing.Size(55, 23)
        Me.btnGet.TabIndex = 13
        Me.btnGet.Text = "Get"
        Me.btnGet.UseVisualStyleBackColor = True
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.ForeColor = System.Drawing.Color.Red
        Me.Label15.Location = New System.Drawing.Point(11, 10)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(303, 14)
        Me.Label15.TabIndex = 15
        Me.Label15.Text = "Double click the Textbox of Tracks to pick a control character."
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.btnEditParsing)
        Me.Panel3.Controls.Add(Me.rtbParsingOutput)
        Me.Panel3.Controls.Add(Me.Label17)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel3.Location = New System.Drawing.Point(0, 373)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(581, 36)
        Me.Panel3.TabIndex = 19
        '
        'btnEditParsing
        '
        Me.btnEditParsing.Location = New System.Drawing.Point(473, 6)
        Me.btnEditParsing.Name = "btnEditParsing"
        Me.btnEditParsing.Size = New System.Drawing.Size(98, 23)
        Me.btnEditParsing.TabIndex = 15
        Me.btnEditParsing.Text = "Edit Rule"
        Me.btnEditParsing.UseVisualStyleBackColor = True
        '
        'rtbParsingOutput
        '
        Me.rtbParsingOutput.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.rtbParsingOutput.Location = New System.Drawing.Point(126, 6)
        Me.rtbParsingOutput.Name = "rtbParsingOutput"
        Me.rtbParsingOutput.ReadOnly = True
        Me.rtbParsingOutput.Size = New System.Drawing.Size(341, 23)
        Me.rtbParsingOutput.TabIndex = 9
        Me.rtbParsingOutput.Text = ""
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(12, 12)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(108, 12)
        Me.Label17.TabIndex = 4
        Me.Label17.Text = "Parsing Output Rule : "
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cbxTrack3Decode)
        Me.GroupBox3.Controls.Add(Me.rtbTrack3ES)
        Me.GroupBox3.Controls.Add(Me.rtbTrack3SS)
        Me.GroupBox3.Controls.Add(Me.Label11)
        Me.GroupBox3.Controls.Add(Me.Label12)
        Me.GroupBox3.Controls.Add(Me.Label13)
        Me.GroupBox3.Dock = System.Windows.Forms.DockStyle.Top
        Me.GroupBox3.Location = New System.Drawing.Point(0, 332)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(581, 41)
        Me.GroupBox3.TabIndex = 17
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Track 3"
        '
        'cbxTrack3Decode
        '
        Me.cbxTrack3Decode.FormattingEnabled = True
        Me.cbxTrack3Decode.Location = New System.Drawing.Point(471, 12)
        Me.cbxTrack3Decode.Name = "cbxTrack3Decode"
        Me.cbxTrack3Decode.Size = New System.Drawing.Size(100, 20)
        Me.cbxTrack3Decode.TabIndex = 11
        '
        'rtbTrack3ES
        '
        Me.rtbTrack3ES.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.rtbTrack3ES.Location = New System.Drawing.Point(276, 12)
        Me.rtbTrack3ES.Name = "rtbTrack3ES"
        Me.rtbTrack3ES.Size = New System.Drawing.Size(104, 23)
        Me.rtbTrack3ES.TabIndex = 9
        Me.rtbTrack3ES.Text = ""
        '
        'rtbTrack3SS
        '
        Me.rtbTrack3SS.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.rtbTrack3SS.Location = New System.Drawing.Point(87, 12)
        Me.rtbTrack3SS.Name = "rtbTrack3SS"
        Me.rtbTrack3SS.Size = New System.Drawing.Size(104, 23)
        Me.rtbTrack3SS.TabIndex = 8
        Me.rtbTrack3SS.Text = ""
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(197, 18)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(73, 12)
        Me.Label11.TabIndex = 7
        Me.Label11.Text = "End Sentinel : "
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(6, 18)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(75, 12)
        Me.Label12.TabIndex = 6
        Me.Label12.Text = "Start Sentinel : "
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(386, 18)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(79, 12)
        Me.Label13.TabIndex = 4
        Me.Label13.Text = "Decode Mode : "
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cbxTrack2Decode)
        Me.GroupBox2.Controls.Add(Me.rtbTrack2ES)
        Me.GroupBox2.Controls.Add(Me.rtbTrack2SS)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Dock = System.Windows.Forms.DockStyle.Top
        Me.GroupBox2.Location = New System.Drawing.Point(0, 291)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(581, 41)
        Me.GroupBox2.TabIndex = 16
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Track 2"
        '
        'cbxTrack2Decode
        '
        Me.cbxTrack2Decode.FormattingEnabled = True
        Me.cbxTrack2Decode.Location = New System.Drawing.Point(471, 12)
        Me.cbxTrack2Decode.Name = "cbxTrack2Decode"
        Me.cbxTrack2Decode.Size = New System.Drawing.Size(100, 20)
        Me.cbxTrack2Decode.TabIndex = 11
        '
        'rtbTrack2ES
        '
        Me.rtbTrack2ES.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.rtbTrack2ES.Location = New System.Drawing.Point(276, 12)
        Me.rtbTrack2ES.Name = "rtbTrack2ES"
        Me.rtbTrack2ES.Size = New System.Drawing.Size(104, 23)
        Me.rtbTrack2ES.TabIndex = 9
        Me.rtbTrack2ES.Text = ""
        '
        'rtbTrack2SS
        '
        Me.rtbTrack2SS.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.rtbTrack2SS.Location = New System.Drawing.Point(87, 12)
        Me.rtbTrack2SS.Name = "rtbTrack2SS"
        Me.rtbTrack2SS.Size = New System.Drawing.Size(104, 23)
        Me.rtbTrack2SS.TabIndex = 8
        Me.rtbTrack2SS.Text = ""
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(197, 18)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(73, 12)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "End Sentinel : "
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 18)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(75, 12)
        Me.Label6.TabIndex = 6
        Me.Label6.Text = "Start Sentinel : "
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(386, 18)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(79, 12)
        Me.Label7.TabIndex = 4
        Me.Label7.Text = "Decode Mode : "
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cbxTrack1Decode)
        Me.GroupBox1.Controls.Add(Me.rtbTrack1ES)
        Me.GroupBox1.Controls.Add(Me.rtbTrack1SS)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Top
        Me.GroupBox1.Location = New System.Drawing.Point(0, 250)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(581, 41)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Track 1"
        '
        'cbxTrack1Decode
        '
        Me.cbxTrack1Decode.FormattingEnabled = True
        Me.cbxTrack1Decode.Location = New System.Drawing.Point(471, 12)
        Me.cbxTrack1Decode.Name = "cbxTrack1Decode"
        Me.cbxTrack1Decode.Size = New System.Drawing.Size(100, 20)
        Me.cbxTrack1Decode.TabIndex = 11
        '
        'rtbTrack1ES
        '
        Me.rtbTrack1ES.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.rtbTrack1ES.Location = New System.Drawing.Point(276, 12)
        Me.rtbTrack1ES.Name = "rtbTrack1ES"
        Me.rtbTrack1ES.Size = New System.Drawing.Size(104, 23)
        Me.rtbTrack1ES.TabIndex = 9
        Me.rtbTrack1ES.Text = ""
        '
        'rtbTrack1SS
        '
        Me.rtbTrack1SS.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.rtbTrack1SS.Location = New System.Drawing.Point(87, 12)
        Me.rtbTrack1SS.Name = "rtbTrack1SS"
        Me.rtbTrack1SS.Size = New System.Drawing.Size(104, 23)
        Me.rtbTrack1SS.TabIndex = 8
        Me.rtbTrack1SS.Text = ""
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(197, 18)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(73, 12)
        Me.Label10.TabIndex = 7
        Me.Label10.Text = "End Sentinel : "
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(6, 18)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(75, 12)
        Me.Label9.TabIndex = 6
        Me.Label9.Text = "Start Sentinel : "
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(386, 18)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(79, 12)
        Me.Label8.TabIndex = 4
        Me.Label8.Text = "Decode Mode : "
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.chkNeverShutdown)
        Me.Panel4.Controls.Add(Me.nudShutdownTime)
        Me.Panel4.Controls.Add(Me.Label16)
        Me.Panel4.Controls.Add(Me.Label4)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel4.Location = New System.Drawing.Point(0, 217)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(581, 33)
        Me.Panel4.TabIndex = 8
        '
        'chkNeverShutdown
        '
        Me.chkNeverShutdown.AutoSize = True
        Me.chkNeverShutdown.Location = New System.Drawing.Point(331, 10)
        Me.chkNeverShutdown.Name = "chkNeverShutdown"
        Me.chkNeverShutdown.Size = New System.Drawing.Size(102, 16)
        Me.chkNeverShutdown.TabIndex = 7
        Me.chkNeverShutdown.Text = "Never Shutdown"
        Me.chkNeverShutdown.UseVisualStyleBackColor = True
        '
        'nudShutdownTime
        '
        Me.nudShutdownTime.DecimalPlaces = 1
        Me.nudShutdownTime.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.nudShutdownTime.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.nudShutdownTime.Location = New System.Drawing.Point(157, 6)
        Me.nudShutdownTime.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.nudShutdownTime.Minimum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.nudShutdownTime.Name = "nudShutdownTime"
        Me.nudShutdownTime.Size = New System.Drawing.Size(104, 22)
        Me.nudShutdownTime.TabIndex = 6
        Me.nudShutdownTime.ThousandsSeparator = True
        Me.nudShutdownTime.Value = New Decimal(New Integer() {300, 0, 0, 0})
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(267, 11)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(43, 12)
        Me.Label16.TabIndex = 5
        Me.Label16.Text = "Seconds"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 11)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(139, 12)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Automatic Shutdown Time : "
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.Button2)
        Me.Panel2.Controls.Add(Me.Button1)
        Me.Panel2.Controls.Add(Me.Label14)
        Me.Panel2.Controls.Add(Me.cbxSequence)
        Me.Panel2.Controls.Add(Me.cbxVolume)
        Me.Panel2.Controls.Add(Me.Label3)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 185)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(581, 32)
        Me.Panel2.TabIndex = 0
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(6, 4)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(36, 23)
        Me.Button1.TabIndex = 5
        Me.Button1.Text = "set"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(329, 9)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(136, 12)
        Me.Label14.TabIndex = 3
        Me.Label14.Text = "Sequence of Track Output : "
        '
        'cbxSequence
        '
        Me.cbxSequence.FormattingEnabled = True
        Me.cbxSequence.Location = New System.Drawing.Point(471, 6)
        Me.cbxSequence.Name = "cbxSequence"
        Me.cbxSequence.Size = New System.Drawing.Size(100, 20)
        Me.cbxSequence.TabIndex = 0
        '
        'cbxVolume
        '
        Me.cbxVolume.FormattingEnabled = True
        Me.cbxVolume.Location = New System.Drawing.Point(157, 6)
        Me.cbxVolume.Name = "cbxVolume"
        Me.cbxVolume.Size = New System.Drawing.Size(104, 20)
        Me.cbxVolume.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(100, 9)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(51, 12)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Volume : "
        '
        'rtbLog
        '
        Me.rtbLog.Dock = System.Windows.Forms.DockStyle.Top
        Me.rtbLog.Location = New System.Drawing.Point(0, 0)
        Me.rtbLog.Name = "rtbLog"
        Me.rtbLog.Size = New System.Drawing.Size(581, 185)
        Me.rtbLog.TabIndex = 0
        Me.rtbLog.Text = ""
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(48, 4)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(36, 23)
        Me.Button2.TabIndex = 6
        Me.Button2.Text = "get"
        Me.Button2.UseVisualStyleBackColor = True
        Me.Button2.Visible = False
        '
        'frmSample
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(581, 517)
        Me.Controls.Add(Me.pnlItems)
        Me.Controls.Add(Me.pnlConnect)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmSample"
        Me.Text = "DORROVIK-BT Config"
        Me.pnlConnect.ResumeLayout(False)
        Me.pnlConnect.PerformLayout()
        Me.pnlItems.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        CType(Me.nudShutdownTime, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlConnect As System.Windows.Forms.Panel
    Friend WithEvents lblRomVersion As System.Windows.Forms.Label
    Friend WithEvents lblSdkVersion As System.Windows.Forms.Label
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents cbxBaudrate As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cbxPort As System.Windows.Forms.ComboBox
    Friend WithEvents pnlItems As System.Windows.Forms.Panel
    Friend WithEvents rtbLog As System.Windows.Forms.RichTextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents rtbTrack1ES As System.Windows.Forms.RichTextBox
    Friend WithEvents rtbTrack1SS As System.Windows.Forms.RichTextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents cbxVolume As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents cbxSequence As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents cbxTrack3Decode As System.Windows.Forms.ComboBox
    Friend WithEvents rtbTrack3ES As System.Windows.Forms.RichTextBox
    Friend WithEvents rtbTrack3SS As System.Windows.Forms.RichTextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cbxTrack2Decode As System.Windows.Forms.ComboBox
    Friend WithEvents rtbTrack2ES As System.Windows.Forms.RichTextBox
    Friend WithEvents rtbTrack2SS As System.Windows.Forms.RichTextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents btnSet As System.Windows.Forms.Button
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents btnGet As System.Windows.Forms.Button
    Friend WithEvents cbxTrack1Decode As System.Windows.Forms.ComboBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents nudShutdownTime As System.Windows.Forms.NumericUpDown
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents chkNeverShutdown As System.Windows.Forms.CheckBox
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents rtbParsingOutput As System.Windows.Forms.RichTextBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents btnEditParsing As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnLoad As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button

End Class
