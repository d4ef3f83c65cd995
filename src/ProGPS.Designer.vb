<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProGPS
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.TimerTO = New System.Windows.Forms.Timer
        Me.lblSats = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.lnkSettings = New System.Windows.Forms.LinkLabel
        Me.lnkSim = New System.Windows.Forms.LinkLabel
        Me.Label2 = New System.Windows.Forms.Label
        Me.lblLatLng = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.lblEN = New System.Windows.Forms.Label
        Me.lblFix = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.lblSpeedBrg = New System.Windows.Forms.Label
        Me.myTabContainer = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.btnReset = New System.Windows.Forms.Button
        Me.lnkDataBytes = New System.Windows.Forms.LinkLabel
        Me.Label6 = New System.Windows.Forms.Label
        Me.lblZ = New System.Windows.Forms.Label
        Me.lblAcc = New System.Windows.Forms.Label
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.lblAlt = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.lblTime = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.TabPage4 = New System.Windows.Forms.TabPage
        Me.lblQuality = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.lnkCoordSys = New System.Windows.Forms.LinkLabel
        Me.PanelInit = New System.Windows.Forms.Panel
        Me.picGPS = New System.Windows.Forms.PictureBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.myTabContainer.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.PanelInit.SuspendLayout()
        Me.SuspendLayout()
        '
        'TimerTO
        '
        Me.TimerTO.Interval = 1000
        '
        'lblSats
        '
        Me.lblSats.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblSats.ForeColor = System.Drawing.Color.White
        Me.lblSats.Location = New System.Drawing.Point(56, -1)
        Me.lblSats.Name = "lblSats"
        Me.lblSats.Size = New System.Drawing.Size(23, 19)
        Me.lblSats.Text = "--"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(3, -1)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(27, 19)
        Me.Label1.Text = "Sats"
        '
        'lnkSettings
        '
        Me.lnkSettings.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Underline)
        Me.lnkSettings.ForeColor = System.Drawing.Color.White
        Me.lnkSettings.LinkColor = System.Drawing.Color.White
        Me.lnkSettings.AutoSize = True
        Me.lnkSettings.Location = New System.Drawing.Point(7, 4)
        Me.lnkSettings.Name = "lnkSettings"
        Me.lnkSettings.Size = New System.Drawing.Size(132, 16)
        Me.lnkSettings.TabIndex = 3
        Me.lnkSettings.Text = "Adjust GPS Settings"
        '
        'lnkSim
        '
        Me.lnkSim.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkSim.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Underline)
        Me.lnkSim.ForeColor = System.Drawing.Color.White
        Me.lnkSim.LinkColor = System.Drawing.Color.White
        Me.lnkSim.AutoSize = True
        Me.lnkSim.Location = New System.Drawing.Point(158, 27)
        Me.lnkSim.Name = "lnkSim"
        Me.lnkSim.Size = New System.Drawing.Size(74, 16)
        Me.lnkSim.TabIndex = 4
        Me.lnkSim.Text = "Simulation"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(3, -1)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(57, 19)
        Me.Label2.Text = "Lng:Lng"
        '
        'lblLatLng
        '
        Me.lblLatLng.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblLatLng.ForeColor = System.Drawing.Color.White
        Me.lblLatLng.Location = New System.Drawing.Point(74, -1)
        Me.lblLatLng.Name = "lblLatLng"
        Me.lblLatLng.Size = New System.Drawing.Size(159, 19)
        Me.lblLatLng.Text = "--"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label3.ForeColor = System.Drawing.Color.White
        Me.Label3.Location = New System.Drawing.Point(3, 18)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 19)
        Me.Label3.Text = "E:N"
        '
        'lblEN
        '
        Me.lblEN.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblEN.ForeColor = System.Drawing.Color.White
        Me.lblEN.Location = New System.Drawing.Point(56, 18)
        Me.lblEN.Name = "lblEN"
        Me.lblEN.Size = New System.Drawing.Size(172, 19)
        Me.lblEN.Text = "888888.888,888888.888"
        '
        'lblFix
        '
        Me.lblFix.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblFix.ForeColor = System.Drawing.Color.White
        Me.lblFix.Location = New System.Drawing.Point(98, -1)
        Me.lblFix.Name = "lblFix"
        Me.lblFix.Size = New System.Drawing.Size(50, 19)
        Me.lblFix.Text = "No Fix"
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label5.ForeColor = System.Drawing.Color.White
        Me.Label5.Location = New System.Drawing.Point(3, -1)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(69, 19)
        Me.Label5.Text = "Speed:Brg"
        '
        'lblSpeedBrg
        '
        Me.lblSpeedBrg.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblSpeedBrg.ForeColor = System.Drawing.Color.White
        Me.lblSpeedBrg.Location = New System.Drawing.Point(74, -1)
        Me.lblSpeedBrg.Name = "lblSpeedBrg"
        Me.lblSpeedBrg.Size = New System.Drawing.Size(120, 19)
        Me.lblSpeedBrg.Text = "--"
        '
        'myTabContainer
        '
        Me.myTabContainer.Controls.Add(Me.TabPage1)
        Me.myTabContainer.Controls.Add(Me.TabPage2)
        Me.myTabContainer.Controls.Add(Me.TabPage4)
        Me.myTabContainer.Controls.Add(Me.TabPage3)
        Me.myTabContainer.Location = New System.Drawing.Point(0, 0)
        Me.myTabContainer.Name = "myTabContainer"
        Me.myTabContainer.SelectedIndex = 0
        Me.myTabContainer.Size = New System.Drawing.Size(240, 106)
        Me.myTabContainer.TabIndex = 9
        Me.myTabContainer.Visible = False
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.Blue
        Me.TabPage1.Controls.Add(Me.btnReset)
        Me.TabPage1.Controls.Add(Me.lnkDataBytes)
        Me.TabPage1.Controls.Add(Me.Label6)
        Me.TabPage1.Controls.Add(Me.lblZ)
        Me.TabPage1.Controls.Add(Me.lblAcc)
        Me.TabPage1.Controls.Add(Me.lblFix)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.lblEN)
        Me.TabPage1.Controls.Add(Me.lblSats)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Location = New System.Drawing.Point(0, 0)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(240, 83)
        Me.TabPage1.Text = "ENZ"
        '
        'btnReset
        '
        Me.btnReset.BackColor = System.Drawing.Color.Blue
        Me.btnReset.ForeColor = System.Drawing.Color.Red
        Me.btnReset.Location = New System.Drawing.Point(146, 62)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(73, 46)
        Me.btnReset.TabIndex = 18
        Me.btnReset.Text = "Reset GPS"
        '
        'lnkDataBytes
        '
        Me.lnkDataBytes.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lnkDataBytes.ForeColor = System.Drawing.Color.White
        Me.lnkDataBytes.LinkColor = System.Drawing.Color.White
        Me.lnkDataBytes.Location = New System.Drawing.Point(180, 35)
        Me.lnkDataBytes.Name = "lnkDataBytes"
        Me.lnkDataBytes.Size = New System.Drawing.Size(61, 19)
        Me.lnkDataBytes.TabIndex = 8
        Me.lnkDataBytes.Text = "0 bytes"
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label6.ForeColor = System.Drawing.Color.White
        Me.Label6.Location = New System.Drawing.Point(3, 37)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(53, 19)
        Me.Label6.Text = "Lev"
        '
        'lblZ
        '
        Me.lblZ.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblZ.ForeColor = System.Drawing.Color.White
        Me.lblZ.Location = New System.Drawing.Point(56, 37)
        Me.lblZ.Name = "lblZ"
        Me.lblZ.Size = New System.Drawing.Size(84, 19)
        Me.lblZ.Text = "8888.888"
        '
        'lblAcc
        '
        Me.lblAcc.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblAcc.ForeColor = System.Drawing.Color.White
        Me.lblAcc.Location = New System.Drawing.Point(180, -1)
        Me.lblAcc.Name = "lblAcc"
        Me.lblAcc.Size = New System.Drawing.Size(50, 19)
        Me.lblAcc.Text = "9.9m"
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.Color.Blue
        Me.TabPage2.Controls.Add(Me.lblAlt)
        Me.TabPage2.Controls.Add(Me.Label10)
        Me.TabPage2.Controls.Add(Me.lblTime)
        Me.TabPage2.Controls.Add(Me.Label7)
        Me.TabPage2.Controls.Add(Me.lblLatLng)
        Me.TabPage2.Controls.Add(Me.Label2)
        Me.TabPage2.Location = New System.Drawing.Point(0, 0)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(232, 80)
        Me.TabPage2.Text = "LL"
        '
        'lblAlt
        '
        Me.lblAlt.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblAlt.ForeColor = System.Drawing.Color.White
        Me.lblAlt.Location = New System.Drawing.Point(74, 18)
        Me.lblAlt.Name = "lblAlt"
        Me.lblAlt.Size = New System.Drawing.Size(163, 19)
        Me.lblAlt.Text = "--"
        '
        'Label10
        '
        Me.Label10.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label10.ForeColor = System.Drawing.Color.White
        Me.Label10.Location = New System.Drawing.Point(3, 18)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(66, 19)
        Me.Label10.Text = "Alt"
        '
        'lblTime
        '
        Me.lblTime.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblTime.ForeColor = System.Drawing.Color.White
        Me.lblTime.Location = New System.Drawing.Point(74, 35)
        Me.lblTime.Name = "lblTime"
        Me.lblTime.Size = New System.Drawing.Size(163, 19)
        Me.lblTime.Text = "--"
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label7.ForeColor = System.Drawing.Color.White
        Me.Label7.Location = New System.Drawing.Point(3, 35)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(66, 19)
        Me.Label7.Text = "GPS Time"
        '
        'TabPage4
        '
        Me.TabPage4.BackColor = System.Drawing.Color.Blue
        Me.TabPage4.Controls.Add(Me.lblQuality)
        Me.TabPage4.Controls.Add(Me.Label9)
        Me.TabPage4.Controls.Add(Me.lblSpeedBrg)
        Me.TabPage4.Controls.Add(Me.Label5)
        Me.TabPage4.Location = New System.Drawing.Point(0, 0)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Size = New System.Drawing.Size(232, 80)
        Me.TabPage4.Text = "Xtra"
        '
        'lblQuality
        '
        Me.lblQuality.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblQuality.ForeColor = System.Drawing.Color.White
        Me.lblQuality.Location = New System.Drawing.Point(74, 18)
        Me.lblQuality.Name = "lblQuality"
        Me.lblQuality.Size = New System.Drawing.Size(120, 19)
        Me.lblQuality.Text = "--"
        '
        'Label9
        '
        Me.Label9.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label9.ForeColor = System.Drawing.Color.White
        Me.Label9.Location = New System.Drawing.Point(3, 18)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(57, 19)
        Me.Label9.Text = "Quality"
        '
        'TabPage3
        '
        Me.TabPage3.BackColor = System.Drawing.Color.Blue
        Me.TabPage3.Controls.Add(Me.lnkCoordSys)
        Me.TabPage3.Controls.Add(Me.lnkSettings)
        Me.TabPage3.Controls.Add(Me.lnkSim)
        Me.TabPage3.Location = New System.Drawing.Point(0, 0)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(232, 80)
        Me.TabPage3.Text = "TabPage3"
        '
        'lnkCoordSys
        '
        Me.lnkCoordSys.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Underline)
        Me.lnkCoordSys.ForeColor = System.Drawing.Color.White
        Me.lnkCoordSys.LinkColor = System.Drawing.Color.White
        Me.lnkCoordSys.AutoSize = True
        Me.lnkCoordSys.Location = New System.Drawing.Point(7, 30)
        Me.lnkCoordSys.Name = "lnkCoordSys"
        Me.lnkCoordSys.Size = New System.Drawing.Size(132, 16)
        Me.lnkCoordSys.TabIndex = 5
        Me.lnkCoordSys.Text = "Coordinate Systems"
        '
        'PanelInit
        '
        Me.PanelInit.BackColor = System.Drawing.Color.Black
        Me.PanelInit.Controls.Add(Me.picGPS)
        Me.PanelInit.Controls.Add(Me.Label4)
        Me.PanelInit.Location = New System.Drawing.Point(0, 0)
        Me.PanelInit.Name = "PanelInit"
        Me.PanelInit.Size = New System.Drawing.Size(240, 136)
        '
        'picGPS
        '
        Me.picGPS.Location = New System.Drawing.Point(3, 3)
        Me.picGPS.Name = "picGPS"
        Me.picGPS.Size = New System.Drawing.Size(48, 48)
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.Label4.ForeColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label4.Location = New System.Drawing.Point(45, 21)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(189, 25)
        Me.Label4.Text = "Initialising Pro GPS.."
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'ProGPS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.myTabContainer)
        Me.Controls.Add(Me.PanelInit)
        Me.ForeColor = System.Drawing.Color.White
        Me.Name = "ProGPS"
        Me.Size = New System.Drawing.Size(240, 356)
        Me.myTabContainer.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.PanelInit.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TimerTO As System.Windows.Forms.Timer
    Friend WithEvents lblSats As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lnkSettings As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkSim As System.Windows.Forms.LinkLabel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblLatLng As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblEN As System.Windows.Forms.Label
    Friend WithEvents lblFix As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblSpeedBrg As System.Windows.Forms.Label
    Friend WithEvents myTabContainer As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents lnkCoordSys As System.Windows.Forms.LinkLabel
    Friend WithEvents PanelInit As System.Windows.Forms.Panel
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblAcc As System.Windows.Forms.Label
    Friend WithEvents lblTime As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents picGPS As System.Windows.Forms.PictureBox
    Friend WithEvents lnkDataBytes As System.Windows.Forms.LinkLabel
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents lblZ As System.Windows.Forms.Label
    Friend WithEvents lblAlt As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents lblQuality As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents btnReset As System.Windows.Forms.Button

End Class
