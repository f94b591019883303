' Drives a form that finds devices through a chosen LAN adapter, shows the picked device's network
' settings and writes edited ones back. Picking an adapter stores its IPv4 address information,
' which the link label uses to propose an address. The adapter's name is passed to every call on
' the shared tPriviZa object. Search fills the list, and selecting an item copies its fields into
' the text boxes. Set Data parses those boxes back into the same item object before sending it.
Imports DorviMex
Imports System.Net
Imports System.Net.NetworkInformation

Public Class PriviZa
    Private tIPAddressInformation As UnicastIPAddressInformation
    ''' <summary>
    ''' Built once with the target address from application settings, then reused by the search,
    ''' wink and set actions.
    ''' </summary>
    Private tPriviZa As New CPriviZa_t(My.Settings.strTargetAddress)
    Private Sub PriviZa_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        cboLANAdapter.Items.Clear()

        Dim astrLANAdapter() As String = HelperFunctions.Win.cWindows.astrGetLANAdapter()
        Dim strLANAdapter As String
        For Each strLANAdapter In astrLANAdapter
            cboLANAdapter.Items.Add(strLANAdapter)
        Next
        ' Selecting the first adapter raises cboLANAdapter_SelectedIndexChanged, so
        ' tIPAddressInformation and the IP label are filled before any user action.
        If cboLANAdapter.Items.Count > 0 Then cboLANAdapter.SelectedIndex = 0

        ' Both members name a property called DisplayMember on the added device objects, so that
        ' property supplies each entry's shown text.
        lstAxias.DisplayMember = "DisplayMember"
        lstAxias.ValueMember = "DisplayMember"
    End Sub

    Private Sub lstAxias_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstAxias.SelectedIndexChanged
        If lstAxias.SelectedIndex <> -1 Then
            Dim tDratarelDevice As CPriviZa_t.CDratarelDevice_t = lstAxias.SelectedItem

            txtMACAddress.Text = tDratarelDevice.MAC
            txtIPAddress.Text = tDratarelDevice.IP.ToString
            txtSubnetmask.Text = tDratarelDevice.SubnetMask.ToString
            txtGateway.Text = tDratarelDevice.Gateway.ToString
            txtHostname.Text = tDratarelDevice.Hostname
            ' Assigning Checked raises chkDHCP_CheckedChanged when the value changes, which
            ' disables or enables the address boxes to match the device.
            chkDHCP.Checked = tDratarelDevice.DHCP
            txtDNSServer.Text = tDratarelDevice.DNS.ToString
            txtDevicename.Text = tDratarelDevice.Username
            txtDeviceType.Text = tDratarelDevice.DeviceClass
            txtCMType.Text = tDratarelDevice.GetModuleTypeName
        Else
            txtMACAddress.Text = ""
            txtIPAddress.Text = ""
            txtSubnetmask.Text = ""
            txtGateway.Text = ""
            txtHostname.Text = ""
            ' Through the DHCP handler, False also re-enables the address boxes.
            chkDHCP.Checked = False
            txtDNSServer.Text = ""
            txtDevicename.Text = ""
            txtDeviceType.Text = ""
            txtCMType.Text = ""
        End If
    End Sub

    Private Sub chkDHCP_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDHCP.CheckedChanged
        If chkDHCP.Checked Then
            txtIPAddress.Enabled = False
            txtSubnetmask.Enabled = False
            txtGateway.Enabled = False
        Else
            txtIPAddress.Enabled = True
            txtSubnetmask.Enabled = True
            txtGateway.Enabled = True
        End If
    End Sub

    Private Sub llPAddress_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llPAddress.LinkClicked
        If tIPAddressInformation IsNot Nothing Then
            Dim tIPAddress As IPAddress = tIPAddressInformation.Address
            Dim abIP As Byte() = tIPAddress.GetAddressBytes

            If abIP(3) <> &HFF Then abIP(3) += 1

            Dim tNewIPAddress As New IPAddress(abIP)

            txtIPAddress.Text = tNewIPAddress.ToString
            ' The gateway box is left unchanged.
            txtSubnetmask.Text = tIPAddressInformation.IPv4Mask.ToString
        End If
    End Sub

    Private Sub cboLANAdapter_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cboLANAdapter.SelectedIndexChanged
        ' When this is Nothing, the link label does nothing and the fallback text below is shown.
        tIPAddressInformation = HelperFunctions.Win.cWindows.tGetIPAddressInformation(HelperFunctions.Win.cWindows.tGetLANAdapterByName(cboLANAdapter.Text))
        If tIPAddressInformation IsNot Nothing Then
            lblIPValue.Text = tIPAddressInformation.Address.ToString
        Else
            lblIPValue.Text = "No IP Available (no physical connection?)"
        End If
    End Sub

    Private Sub cmdSearch_Click(sender As System.Object, e As System.EventArgs) Handles cmdSearch.Click
        lstAxias.Items.Clear()

        Dim tDevices As List(Of CPriviZa_t.CDratarelDevice_t) = tPriviZa.SearchDevices(cboLANAdapter.Text, 500)
        For Each tDevice As CPriviZa_t.CDratarelDevice_t In tDevices
            lstAxias.Items.Add(tDevice)
        Next
        ' Setting index 0 fires the selection handler. Otherwise the handler is called directly,
        ' so an empty result clears the boxes and a kept selection refreshes them.
        If lstAxias.Items.Count > 0 AndAlso lstAxias.SelectedIndex = -1 Then
            lstAxias.SelectedIndex = 0
        Else
            lstAxias_SelectedIndexChanged(sender, e)
        End If
    End Sub

    Private Sub cmdWink_Click(sender As System.Object, e As System.EventArgs) Handles cmdWink.Click
        Dim tDratarelDevice As CPriviZa_t.CDratarelDevice_t = lstAxias.SelectedItem
        If tDratarelDevice Is Nothing Then Exit Sub
        Dim bOK As Boolean = tPriviZa.Wink(cboLANAdapter.Text, tDratarelDevice, 500)

        If bOK Then
            MessageBox.Show("OK")
        Else
            MessageBox.Show("Failed!")
        End If
    End Sub

    Private Sub cmdSetData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSetData.Click
        Dim tDratarelDevice As CPriviZa_t.CDratarelDevice_t = lstAxias.SelectedItem
        If tDratarelDevice Is Nothing Then Exit Sub

        Try
            If chkDHCP.Checked Then
                tDratarelDevice.IP = System.Net.IPAddress.Parse("0.0.0.0")
                tDratarelDevice.SubnetMask = System.Net.IPAddress.Parse("0.0.0.0")
                tDratarelDevice.Gateway = System.Net.IPAddress.Parse("0.0.0.0")
            Else
                tDratarelDevice.IP = System.Net.IPAddress.Parse(txtIPAddress.Text)
                tDratarelDevice.SubnetMask = System.Net.IPAddress.Parse(txtSubnetmask.Text)
                tDratarelDevice.Gateway = System.Net.IPAddress.Parse(txtGateway.Text)
            End If
            ' DNS is parsed even with DHCP on. An empty or malformed field shows Parse's message,
            ' and nothing is sent to the device.
            tDratarelDevice.DNS = System.Net.IPAddress.Parse(txtDNSServer.Text)
        Catch ex As FormatException
            MessageBox.Show(ex.Message)
            Exit Sub
        End Try
        ' These are set only once every parse has succeeded. The address fields above are already
        ' changed on the listed object, even if sending later fails.
        tDratarelDevice.Hostname = txtHostname.Text
        tDratarelDevice.DHCP = chkDHCP.Checked

        ' Passes 5000, ten times the value used for search and wink.
        Dim bOK As Boolean = tPriviZa.SetIPSettings(cboLANAdapter.Text, tDratarelDevice, 5000)

        If bOK Then
            MessageBox.Show("OK")
            ' Reloads the boxes from the updated item.
            lstAxias_SelectedIndexChanged(sender, e)
        Else
            MessageBox.Show("Failed!")
        End If
        ' Repaints the list so entry text reflects the changed properties.
        lstAxias.Refresh()
    End Sub
End Class
