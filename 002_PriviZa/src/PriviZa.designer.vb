Imports DorviMex
Imports System.Net
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PriviZa
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PriviZa))
        Me.lstAxias = New System.Windows.Forms.ListBox()
        Me.cboLANAdapter = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblIP = New System.Windows.Forms.Label()
        Me.lblIPValue = New System.Windows.Forms.Label()
        Me.lvlDevicename = New System.Windows.Forms.Label()
        Me.lblDeviceType = New System.Windows.Forms.Label()
        Me.lblMACAddress = New System.Windows.Forms.Label()
        Me.lblCMType = New System.Windows.Forms.Label()
        Me.lblSubnetmask = New System.Windows.Forms.Label()
        Me.lblHostname = New System.Windows.Forms.Label()
        Me.lblGateway = New System.Windows.Forms.Label()
        Me.lblDNSServer = New System.Windows.Forms.Label()
        Me.lblDHCP = New System.Windows.Forms.Label()
        Me.txtDevicename = New System.Windows.Forms.TextBox()
        Me.grpSettings = New System.Windows.Forms.GroupBox()
        Me.llPAddress = New System.Windows.Forms.LinkLabel()
        Me.cmdSetData = New System.Windows.Forms.Button()
        Me.cmdWink = New System.Windows.Forms.Button()
        Me.chkDHCP = New System.Windows.Forms.CheckBox()
        Me.txtHostname = New System.Windows.Forms.TextBox()
        Me.txtDNSServer = New System.Windows.Forms.TextBox()
        Me.txtGateway = New System.Windows.Forms.TextBox()
        Me.txtSubnetmask = New System.Windows.Forms.TextBox()
        Me.txtIPAddress = New System.Windows.Forms.TextBox()
        Me.txtMACAddress = New System.Windows.Forms.TextBox()
        Me.txtCMType = New System.Windows.Forms.TextBox()
        Me.txtDeviceType = New System.Windows.Forms.TextBox()
        Me.grpAxias = New System.Windows.Forms.GroupBox()
        Me.cmdSearch = New System.Windows.Forms.Button()
        Me.grpLAN = New System.Windows.Forms.GroupBox()
        Me.pictureBox = New System.Windows.Forms.PictureBox()
        Me.grpSettings.SuspendLayout()
        Me.grpAxias.SuspendLayout()
        Me.grpLAN.SuspendLayout()
        CType(Me.pictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lstAxias
        '
        Me.lstAxias.FormattingEnabled = True
        Me.lstAxias.Location = New System.Drawing.Point(6, 21)
        Me.lstAxias.Name = "lstAxias"
        Me.lstAxias.Size = New System.Drawing.Size(180, 277)
        Me.lstAxias.TabIndex = 0
        '
        'cboLANAdapter
        '
        Me.cboLANAdapter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLANAdapter.FormattingEnabled = True
        Me.cboLANAdapter.Location = New System.Drawing.Point(99, 23)
        Me.cboLANAdapter.Name = "cboLANAdapter"
        Me.cboLANAdapter.Size = New System.Drawing.Size(243, 21)
        Me.cboLANAdapter.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(71, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "LAN Adapter:"
        '
        'lblIP
        '
        Me.lblIP.AutoSize = True
        Me.lblIP.Location = New System.Drawing.Point(6, 52)
        Me.lblIP.Name = "lblIP"
        Me.lblIP.Size = New System.Drawing.Size(20, 13)
        Me.lblIP.TabIndex = 3
        Me.lblIP.Text = "IP:"
        '
        'lblIPValue
        '
        Me.lblIPValue.AutoSize = True
        Me.lblIPValue.Location = New System.Drawing.Point(96, 52)
        Me.lblIPValue.Name = "lblIPValue"
        Me.lblIPValue.Size = New System.Drawing.Size(17, 13)
        Me.lblIPValue.TabIndex = 4
        Me.lblIPValue.Text = "IP"
        '
        'lvlDevicename
        '
        Me.lvlDevicename.AutoSize = True
        Me.lvlDevicename.Location = New System.Drawing.Point(15, 35)
        Me.lvlDevicename.Name = "lvlDevicename"
        Me.lvlDevicename.Size = New System.Drawing.Size(75, 13)
        Me.lvlDevicename.TabIndex = 5
        Me.lvlDevicename.Text = "Device Name:"
        '
        'lblDeviceType
        '
        Me.lblDeviceType.AutoSize = True
        Me.lblDeviceType.Location = New System.Drawing.Point(15, 57)
        Me.lblDeviceType.Name = "lblDeviceType"
        Me.lblDeviceType.Size = New System.Drawing.Size(71, 13)
        Me.lblDeviceType.TabIndex = 6
        Me.lblDeviceType.Text = "Device Type:"
        '
        'lblMACAddress
        '
        Me.lblMACAddress.AutoSize = True
        Me.lblMACAddress.Location = New System.Drawing.Point(15, 124)
        Me.lblMACAddress.Name = "lblMACAddress"
        Me.lblMACAddress.Size = New System.Drawing.Size(74, 13)
        Me.lblMACAddress.TabIndex = 7
        Me.lblMACAddress.Text = "MAC Address:"
        '
        'lblCMType
        '
        Me.lblCMType.AutoSize = True
        Me.lblCMType.Location = New System.Drawing.Point(15, 79)
        Me.lblCMType.Name = "lblCMType"
        Me.lblCMType.Size = New System.Drawing.Size(53, 13)
        Me.lblCMType.TabIndex = 10
        Me.lblCMType.Text = "CM Type:"
        '
        'lblSubnetmask
        '
        Me.lblSubnetmask.AutoSize = True
        Me.lblSubnetmask.Location = New System.Drawing.Point(15, 170)
        Me.lblSubnetmask.Name = "lblSubnetmask"
        Me.lblSubnetmask.Size = New System.Drawing.Size(52, 13)
        Me.lblSubnetmask.TabIndex = 14
        Me.lblSubnetmask.Text = "Netmask:"
        '
        'lblHostname
        '
        Me.lblHostname.AutoSize = True
        Me.lblHostname.Location = New System.Drawing.Point(15, 238)
        Me.lblHostname.Name = "lblHostname"
        Me.lblHostname.Size = New System.Drawing.Size(58, 13)
        Me.lblHostname.TabIndex = 13
        Me.lblHostname.Text = "Hostname:"
        '
        'lblGateway
        '
        Me.lblGateway.AutoSize = True
        Me.lblGateway.Location = New System.Drawing.Point(15, 192)
        Me.lblGateway.Name = "lblGateway"
        Me.lblGateway.Size = New System.Drawing.Size(89, 13)
        Me.lblGateway.TabIndex = 12
        Me.lblGateway.Text = "Default Gateway:"
        '
        'lblDNSServer
        '
        Me.lblDNSServer.AutoSize = True
        Me.lblDNSServer.Location = New System.Drawing.Point(15, 215)
        Me.lblDNSServer.Name = "lblDNSServer"
        Me.lblDNSServer.Size = New System.Drawing.Size(67, 13)
        Me.lblDNSServer.TabIndex = 11
        Me.lblDNSServer.Text = "DNS Server:"
        '
        'lblDHCP
        '
        Me.lblDHCP.AutoSize = True
        Me.lblDHCP.Location = New System.Drawing.Point(15, 262)
        Me.lblDHCP.Name = "lblDHCP"
        Me.lblDHCP.Size = New System.Drawing.Size(40, 13)
        Me.lblDHCP.TabIndex = 15
        Me.lblDHCP.Text = "DHCP:"
        '
        'txtDevicename
        '
        Me.txtDevicename.Location = New System.Drawing.Point(110, 32)
        Me.txtDevicename.Name = "txtDevicename"
        Me.txtDevicename.ReadOnly = True
        Me.txtDevicename.Size = New System.Drawing.Size(262, 20)
        Me.txtDevicename.TabIndex = 16
        '
        'grpSettings
        '
        Me.grpSettings.Controls.Add(Me.llPAddress)
        Me.grpSettings.Controls.Add(Me.cmdSetData)
        Me.grpSettings.Controls.Add(Me.cmdWink)
        Me.grpSettings.Controls.Add(Me.chkDHCP)
        Me.grpSettings.Controls.Add(Me.txtHostname)
        Me.grpSettings.Controls.Add(Me.txtDNSServer)
        Me.grpSettings.Controls.Add(Me.txtGateway)
        Me.grpSettings.Controls.Add(Me.txtSubnetmask)
        Me.grpSettings.Controls.Add(Me.txtIPAddress)
        Me.grpSettings.Controls.Add(Me.txtMACAddress)
        Me.grpSettings.Controls.Add(Me.txtCMType)
        Me.grpSettings.Controls.Add(Me.txtDeviceType)
        Me.grpSettings.Controls.Add(Me.lvlDevicename)
        Me.grpSettings.Controls.Add(Me.txtDevicename)
        Me.grpSettings.Controls.Add(Me.lblDeviceType)
        Me.grpSettings.Controls.Add(Me.lblDHCP)
        Me.grpSettings.Controls.Add(Me.lblMACAddress)
        Me.grpSettings.Controls.Add(Me.lblSubnetmask)
        Me.grpSettings.Controls.Add(Me.lblHostname)
        Me.grpSettings.Controls.Add(Me.lblGateway)
        Me.grpSettings.Controls.Add(Me.lblCMType)
        Me.grpSettings.Controls.Add(Me.lblDNSServer)
        Me.grpSettings.Location = New System.Drawing.Point(228, 93)
        Me.grpSettings.Name = "grpSettings"
        Me.grpSettings.Size = New System.Drawing.Size(402, 315)
        Me.grpSettings.TabIndex = 17
        Me.grpSettings.TabStop = False
        Me.grpSettings.Text = "Inverter Settings"
        '
        'llPAddress
        '
        Me.llPAddress.AutoSize = True
        Me.llPAddress.Location = New System.Drawing.Point(15, 147)
        Me.llPAddress.Name = "llPAddress"
        Me.llPAddress.Size = New System.Drawing.Size(61, 13)
        Me.llPAddress.TabIndex = 29
        Me.llPAddress.TabStop = True
        Me.llPAddress.Text = "IP Address:"
        '
        'cmdSetData
        '
        Me.cmdSetData.Location = New System.Drawing.Point(281, 284)
        Me.cmdSetData.Name = "cmdSetData"
        Me.cmdSetData.Size = New System.Drawing.Size(90, 24)
        Me.cmdSetData.TabIndex = 28
        Me.cmdSetData.Text = "Set Data"
        Me.cmdSetData.UseVisualStyleBackColor = True
        '
        'cmdWink
        '
        Me.cmdWink.Location = New System.Drawing.Point(25, 284)
        Me.cmdWink.Name = "cmdWink"
        Me.cmdWink.Size = New System.Drawing.Size(85, 25)
        Me.cmdWink.TabIndex = 27
        Me.cmdWink.Text = "Wink"
        Me.cmdWink.UseVisualStyleBackColor = True
        '
        'chkDHCP
        '
        Me.chkDHCP.AutoSize = True
        Me.chkDHCP.Location = New System.Drawing.Point(110, 258)
        Me.chkDHCP.Name = "chkDHCP"
        Me.chkDHCP.Size = New System.Drawing.Size(15, 14)
        Me.chkDHCP.TabIndex = 26
        Me.chkDHCP.UseVisualStyleBackColor = True
        '
        'txtHostname
        '
        Me.txtHostname.Location = New System.Drawing.Point(110, 235)
        Me.txtHostname.Name = "txtHostname"
        Me.txtHostname.Size = New System.Drawing.Size(262, 20)
        Me.txtHostname.TabIndex = 25
        '
        'txtDNSServer
        '
        Me.txtDNSServer.Location = New System.Drawing.Point(110, 211)
        Me.txtDNSServer.Name = "txtDNSServer"
        Me.txtDNSServer.Size = New System.Drawing.Size(262, 20)
        Me.txtDNSServer.TabIndex = 24
        '
        'txtGateway
        '
        Me.txtGateway.Location = New System.Drawing.Point(110, 189)
        Me.txtGateway.Name = "txtGateway"
        Me.txtGateway.Size = New System.Drawing.Size(262, 20)
        Me.txtGateway.TabIndex = 23
        '
        'txtSubnetmask
        '
        Me.txtSubnetmask.Location = New System.Drawing.Point(110, 167)
        Me.txtSubnetmask.Name = "txtSubnetmask"
        Me.txtSubnetmask.Size = New System.Drawing.Size(262, 20)
        Me.txtSubnetmask.TabIndex = 22
        '
        'txtIPAddress
        '
        Me.txtIPAddress.Location = New System.Drawing.Point(110, 142)
        Me.txtIPAddress.Name = "txtIPAddress"
        Me.txtIPAddress.Size = New System.Drawing.Size(262, 20)
        Me.txtIPAddress.TabIndex = 21
        '
        'txtMACAddress
        '
        Me.txtMACAddress.Location = New System.Drawing.Point(110, 120)
        Me.txtMACAddress.Name = "txtMACAddress"
        Me.txtMACAddress.ReadOnly = True
        Me.txtMACAddress.Size = New System.Drawing.Size(262, 20)
        Me.txtMACAddress.TabIndex = 20
        '
        'txtCMType
        '
        Me.txtCMType.Location = New System.Drawing.Point(110, 76)
        Me.txtCMType.Name = "txtCMType"
        Me.txtCMType.ReadOnly = True
        Me.txtCMType.Size = New System.Drawing.Size(262, 20)
        Me.txtCMType.TabIndex = 18
        '
        'txtDeviceType
        '
        Me.txtDeviceType.Location = New System.Drawing.Point(110, 54)
        Me.txtDeviceType.Name = "txtDeviceType"
        Me.txtDeviceType.ReadOnly = True
        Me.txtDeviceType.Size = New System.Drawing.Size(262, 20)
        Me.txtDeviceType.TabIndex = 17
        '
        'grpAxias
        '
        Me.grpAxias.Controls.Add(Me.lstAxias)
        Me.grpAxias.Location = New System.Drawing.Point(11, 94)
        Me.grpAxias.Name = "grpAxias"
        Me.grpAxias.Size = New System.Drawing.Size(206, 314)
        Me.grpAxias.TabIndex = 18
        Me.grpAxias.TabStop = False
        Me.grpAxias.Text = "Inverters"
        '
        'cmdSearch
        '
        Me.cmdSearch.Location = New System.Drawing.Point(348, 23)
        Me.cmdSearch.Name = "cmdSearch"
        Me.cmdSearch.Size = New System.Drawing.Size(56, 21)
        Me.cmdSearch.TabIndex = 19
        Me.cmdSearch.Text = "Search"
        Me.cmdSearch.UseVisualStyleBackColor = True
        '
        'grpLAN
        '
        Me.grpLAN.Controls.Add(Me.Label1)
        Me.grpLAN.Controls.Add(Me.cmdSearch)
        Me.grpLAN.Controls.Add(Me.cboLANAdapter)
        Me.grpLAN.Controls.Add(Me.lblIP)
        Me.grpLAN.Controls.Add(Me.lblIPValue)
        Me.grpLAN.Location = New System.Drawing.Point(11, 4)
        Me.grpLAN.Name = "grpLAN"
        Me.grpLAN.Size = New System.Drawing.Size(410, 83)
        Me.grpLAN.TabIndex = 1
        Me.grpLAN.TabStop = False
        Me.grpLAN.Text = "LAN Settings"
        '
        'pictureBox
        '
        Me.pictureBox.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.pictureBox.Image = CType(resources.GetObject("pictureBox.Image"), System.Drawing.Image)
        Me.pictureBox.Location = New System.Drawing.Point(431, 14)
        Me.pictureBox.Name = "pictureBox"
        Me.pictureBox.Size = New System.Drawing.Size(199, 55)
        Me.pictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pictureBox.TabIndex = 35
        Me.pictureBox.TabStop = False
        '
        'PriviZa
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(638, 414)
        Me.Controls.Add(Me.pictureBox)
        Me.Controls.Add(Me.grpLAN)
        Me.Controls.Add(Me.grpAxias)
        Me.Controls.Add(Me.grpSettings)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "PriviZa"
        Me.Text = "Dratarel TCP Config Tool"
        Me.grpSettings.ResumeLayout(False)
        Me.grpSettings.PerformLayout()
        Me.grpAxias.ResumeLayout(False)
        Me.grpLAN.ResumeLayout(False)
        Me.grpLAN.PerformLayout()
        CType(Me.pictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstAxias As System.Windows.Forms.ListBox
    Friend WithEvents cboLANAdapter As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblIP As System.Windows.Forms.Label
    Friend WithEvents lblIPValue As System.Windows.Forms.Label
    Friend WithEvents lvlDevicename As System.Windows.Forms.Label
    Friend WithEvents lblDeviceType As System.Windows.Forms.Label
    Friend WithEvents lblMACAddress As System.Windows.Forms.Label
    Friend WithEvents lblCMType As System.Windows.Forms.Label
    Friend WithEvents lblSubnetmask As System.Windows.Forms.Label
    Friend WithEvents lblHostname As System.Windows.Forms.Label
    Friend WithEvents lblGateway As System.Windows.Forms.Label
    Friend WithEvents lblDNSServer As System.Windows.Forms.Label
    Friend WithEvents lblDHCP As System.Windows.Forms.Label
    Friend WithEvents txtDevicename As System.Windows.Forms.TextBox
    Friend WithEvents grpSettings As System.Windows.Forms.GroupBox
    Friend WithEvents chkDHCP As System.Windows.Forms.CheckBox
    Friend WithEvents txtHostname As System.Windows.Forms.TextBox
    Friend WithEvents txtDNSServer As System.Windows.Forms.TextBox
    Friend WithEvents txtGateway As System.Windows.Forms.TextBox
    Friend WithEvents txtSubnetmask As System.Windows.Forms.TextBox
    Friend WithEvents txtIPAddress As System.Windows.Forms.TextBox
    Friend WithEvents txtMACAddress As System.Windows.Forms.TextBox
    Friend WithEvents txtCMType As System.Windows.Forms.TextBox
    Friend WithEvents txtDeviceType As System.Windows.Forms.TextBox
    Friend WithEvents grpAxias As System.Windows.Forms.GroupBox
    Friend WithEvents cmdSearch As System.Windows.Forms.Button
    Friend WithEvents grpLAN As System.Windows.Forms.GroupBox
    Friend WithEvents cmdWink As System.Windows.Forms.Button
    Friend WithEvents cmdSetData As System.Windows.Forms.Button
    Friend WithEvents llPAddress As System.Windows.Forms.LinkLabel
    Private WithEvents pictureBox As PictureBox
End Class
