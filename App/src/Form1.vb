' Finds 1-Wire bus interfaces and reads temperature sensors attached to them, writing progress and
' results into txtResults. Each read button builds a list of interfaces: every HA7Net returned by
' network discovery, or one HA7E opened on the port typed in txtPort. It then runs a ROM search on
' each interface and wraps every returned address in a sensor object bound to that interface,
' before reading each sensor in turn. The locate button only lists discovered HA7Nets and selects
' the HA7Net option. The two read handlers differ only in search argument, sensor class and
' temperature call.
Imports DorroDex

Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub btnLocateHA7Nets_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLocateHA7Nets.Click
        txtResults.AppendText(ControlChars.CrLf + "Looking for HA7Nets...")
        Dim DiscoveredHA7Nets As ArrayList = HA7Net.DiscoverHA7Nets()
        txtResults.AppendText(ControlChars.CrLf + "Found " + DiscoveredHA7Nets.Count.ToString + " HA7Nets.")
        txtResults.AppendText(ControlChars.CrLf + "IP Address" + ControlChars.Tab + "MAC Address" + ControlChars.Tab + "HTTP" + ControlChars.Tab + "SSL" + ControlChars.Tab + "Type")
        Dim ha7 As HA7Net.DiscoveryResponse
        ' Each ArrayList item is cast to DiscoveryResponse as the loop runs.
        For Each ha7 In DiscoveredHA7Nets
            With txtResults
                .AppendText(ControlChars.CrLf)
                .AppendText(ha7.IPAddress.ToString + ControlChars.Tab)
                .AppendText(ha7.SerialNumber + ControlChars.Tab)
                .AppendText(ha7.Port.ToString + ControlChars.Tab)
                .AppendText(ha7.SSLPort.ToString + ControlChars.Tab)
                .AppendText(ha7.DeviceName)
                .Refresh()
            End With
            ' Overwritten on every pass, so txtPort ends up holding the last HA7Net's IP address.
            ' If none are found, txtPort keeps its old text and the radio button is left
            ' unchanged.
            txtPort.Text = ha7.IPAddress.ToString
            rbHA7Net.Checked = True
        Next
        txtResults.AppendText(ControlChars.CrLf + "Finished.")
    End Sub

    Private Sub btnReadDS18S20s_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadDS18S20s.Click
        Dim OWInterfaces As New ArrayList
        Dim DS18S20List As New ArrayList

        ' Clearing and repainting first lets the user see an empty box before discovery blocks the
        ' UI thread.
        txtResults.Clear()
        txtResults.Refresh()


        ' The two radio checks are independent. If neither is checked, no interface is added and
        ' only the header lines are printed.
        If rbHA7Net.Checked Then
            txtResults.AppendText("Locating HA7Nets.")
            Dim DiscoveredHA7Nets As ArrayList = HA7Net.DiscoverHA7Nets()
            Dim discoveredHA7 As HA7Net.DiscoveryResponse
            For Each discoveredHA7 In DiscoveredHA7Nets
                OWInterfaces.Add(New HA7Net(discoveredHA7.IPAddress.ToString, discoveredHA7.Port, discoveredHA7.SSLPort))
            Next
        End If
        If rbHA7E.Checked Then
            ' Uses the port text as it stands, such as the "COM5:" filled in when HA7E is
            ' selected.
            OWInterfaces.Add(New HA7E(txtPort.Text))
        End If

        txtResults.AppendText(ControlChars.CrLf + "Discovering DS18S20's")
        Dim Owi As OWInterface.PELLELIX_OWInterface
        ' Each item is cast to PELLELIX_OWInterface, so both HA7Net and HA7E objects must convert
        ' to that type.
        For Each Owi In OWInterfaces
            ' Every address in the response is treated as a DS18S20 without further checking, so
            ' the search argument decides which devices get listed.
            Dim OWAddresses As OWInterface.OW_Response = Owi.OW_SearchROM(16, False)
            Dim Address As String
            For Each Address In OWAddresses.Data
                ' Each sensor keeps the interface it was found on, which it uses later when read.
                DS18S20List.Add(New DS18S20(Address, Owi))
            Next
        Next

        txtResults.AppendText(ControlChars.CrLf + "Reading Temperature.")
        txtResults.AppendText(ControlChars.CrLf + "Address" + ControlChars.Tab + ControlChars.Tab + ControlChars.Tab + "Temperature")
        Dim DS18 As DS18S20
        For Each DS18 In DS18S20List
            ' One line per sensor: its ROM id, a tab, then its temperature.
            txtResults.AppendText(ControlChars.CrLf + DS18.ROMId + ControlChars.Tab + DS18.GetTemperature(True).ToString)
        Next
    End Sub

    Private Sub rbHA7E_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbHA7E.CheckedChanged
        If rbHA7E.Checked = True Then
            ' Only sets a default. The user may edit it before reading.
            txtPort.Text = "COM5:"
        End If
    End Sub

    Private Sub btnReadDS18B20s_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadDS18B20s.Click
        Dim OWInterfaces As New ArrayList
        Dim DS18B20List As New ArrayList
        Dim Owi As OWInterface.PELLELIX_OWInterface

        txtResults.Clear()
        txtResults.Refresh()


        If rbHA7Net.Checked Then
            txtResults.AppendText("Locating HA7Nets.")
            Dim DiscoveredHA7Nets As ArrayList = HA7Net.DiscoverHA7Nets()
            Dim discoveredHA7 As HA7Net.DiscoveryResponse
            For Each discoveredHA7 In DiscoveredHA7Nets
                OWInterfaces.Add(New HA7Net(discoveredHA7.IPAddress.ToString, discoveredHA7.Port, discoveredHA7.SSLPort))
            Next
        End If
        If rbHA7E.Checked Then
            OWInterfaces.Add(New HA7E(txtPort.Text))
        End If

        txtResults.AppendText(ControlChars.CrLf + "Discovering DS18B20's")
        For Each Owi In OWInterfaces
            Dim OWAddresses As OWInterface.OW_Response = Owi.OW_SearchROM(40, False)
            Dim Address As String
            For Each Address In OWAddresses.Data
                DS18B20List.Add(New DS18B20(Address, Owi))
            Next
        Next

        txtResults.AppendText(ControlChars.CrLf + "Reading Temperature.")
        txtResults.AppendText(ControlChars.CrLf + "Address" + ControlChars.Tab + ControlChars.Tab + ControlChars.Tab + "Temperature")
        Dim DS18 As DS18B20
        For Each DS18 In DS18B20List
            ' Unlike the DS18S20 call, the DS18B20 read takes a second argument, 12.
            txtResults.AppendText(ControlChars.CrLf + DS18.ROMId + ControlChars.Tab + DS18.GetTemperature(True, 12).ToString)
        Next
    End Sub
End Class
