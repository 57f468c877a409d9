' WPF window that reads a monitoring unit's settings and logged readings through
' brarevo_device_01, lets the user edit and send the settings back, and charts ambient
' temperature, humidity and refrigerator temperature. On load it configures the device and shows a
' busy overlay. It then requests all info and fills a combo with nearby Wi-Fi names taken from
' netsh output. The info response fills the fields and, for a plausible device clock, starts a
' data request. The data response rebuilds listdata, redraws the chart and reveals the table
' button. listdata is shared by the chart and the table window.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Research.DynamicDataDisplay
Imports Microsoft.Research.DynamicDataDisplay.DataSources

Public Class frmDeviceItem

    ''' <summary>
    ''' Value 0 is not a member; IsConnectType keeps it when the caller sets no type, and Loaded
    ''' closes the window in that case.
    ''' </summary>
    Public Enum ConnectType
        UseSerial = 1
        UseLocalNetwork = 2
        UseAccount = 3
    End Enum

    Public Structure GrafikDatasi
        Public tarih As DateTime
        Public value As Double
    End Structure

    Dim ucbusy As New uc_simple_busy
    WithEvents device As New brarevo_device_01

    Dim GrafikData As New Dictionary(Of String, List(Of GrafikDatasi))
    Dim grphseviye As LineGraph = Nothing
    Dim grphdebi As LineGraph = Nothing
    Dim grphanlikseviye As LineGraph = Nothing

    Public IsConnectType As ConnectType = 0
    Public Host As String
    Public Baud As String

    ''' <summary>
    ''' Replaced with a new list on each successful data response and sorted in place by
    ''' GrafikUpdate; the table window receives this same list object.
    ''' </summary>
    Dim listdata As New List(Of vDataType)

    ''' <summary>
    ''' Failed setup attempts in the current press; reset on success or after the third failure.
    ''' </summary>
    Dim kurmadeneme As Integer = 0
    ''' <summary>
    ''' Pads to two digits for building the setup date, e.g. 7 gives "07" and 12 gives "12".
    ''' </summary>
    Function GetBasStr(i As Integer) As String
        If i < 10 Then
            Return "0" & i.ToString
        Else
            Return i
        End If
    End Function

     ''' <summary>
     ''' Clears old series, then adds three line series over listdata, each mapping the record date
     ''' to the X axis and one reading to Y; vaxis ends up showing the last series' label.
     ''' </summary>
     Public Sub GrafikUpdate()

        ' Removes one LineGraph and restarts by recursion, so removal never shifts indexes under a
        ' running loop; recursion ends when no LineGraph child remains.
        For i As Integer = 0 To plotter.Children.Count - 1
            If TypeOf (plotter.Children.Item(i)) Is LineGraph Then
                plotter.Children.RemoveAt(i)
                GrafikUpdate()
                Exit Sub
            End If
        Next

        Dim vdauto As EnumerableDataSource(Of vDataType)
        Dim vddata As EnumerableDataSource(Of vDataType)

        vdauto = New EnumerableDataSource(Of vDataType)(listdata)
        ' dateAxis converts the DateTime to the double the plotter needs, so points line up with
        ' the date axis labels.
        vdauto.SetXMapping(Function(ci) dateAxis.ConvertToDouble(ci.Tarih))
        vdauto.SetYMapping(Function(ci) ci.OrtamSicaklik)
        plotter.AddLineGraph(vdauto, Color.FromArgb(255, 255, 150, 125), 1, "Ortam Sıcaklığı(C)")
        vaxis.Content = "Ortam Sıcaklığı(C)"

        Dim vdata As EnumerableDataSource(Of vDataType)
        vdata = New EnumerableDataSource(Of vDataType)(listdata)
        vdata.SetXMapping(Function(ci) dateAxis.ConvertToDouble(ci.Tarih))
        vdata.SetYMapping(Function(ci) ci.OrtamNem)
        plotter.AddLineGraph(vdata, Color.FromArgb(255, 153, 255, 51), 1, "NEM(%)")
        vaxis.Content = "NEM(%)"

        ' Sorts the shared list newest first in place, so the table window later sees this order
        ' too.
        listdata.Sort(Function(x, y) y.Tarih.CompareTo(x.Tarih))

        vddata = New EnumerableDataSource(Of vDataType)(listdata)
        vddata.SetXMapping(Function(ci) dateAxis.ConvertToDouble(ci.Tarih))
        vddata.SetYMapping(Function(ci) ci.BuzSicaklik)
        plotter.AddLineGraph(vddata, Color.FromArgb(255, 55, 125, 255), 1, "Buzdolabı Sıcaklığı(C)")
        vaxis.Content = "Buzdolabı Sıcaklığı(C)"

        plotter.FitToView()

    End Sub

    Private Sub frmDeviceItem_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' The first word of the selected interval text is what btnsagimyap sends as the sampling
        ' interval.
        cbsagimaraligi.SelectedIndex = 4

        vbtntablo.Visibility = Windows.Visibility.Collapsed

        ' Host holds the serial port or network address, matching the chosen connection type.
        device.SetConfig(IsConnectType, Host)

        If IsConnectType = 0 Then Me.Close()

        If IsConnectType = ConnectType.UseSerial Then
            lblbaglanti.Content = "Bağlantı : Serial " & Host
        End If

        If IsConnectType = ConnectType.UseLocalNetwork Then
            lblbaglanti.Content = "Bağlantı : Local Network " & Host
        End If

        ' The overlay stays until device_OnInfoResponse closes it, or until the window closes on a
        ' failed connection.
        ucbusy.ShowThis(maingrid, "Lütfen Bekleyiniz.")

        device.GetDeviceAllInfo()

        ' netsh lists visible wireless networks; output is read to the end before WaitForExit so a
        ' full redirected pipe cannot block the process.
        Dim wifiProc = New Process()
        wifiProc.StartInfo.CreateNoWindow = True

        wifiProc.StartInfo.FileName = "netsh"
        wifiProc.StartInfo.Arguments = "wlan show networks mode=ssid"
        wifiProc.StartInfo.RedirectStandardOutput = True
        wifiProc.StartInfo.UseShellExecute = False
        wifiProc.Start()

        Dim wifi As String = wifiProc.StandardOutput.ReadToEnd()
        wifiProc.WaitForExit()
        wifiProc.Dispose()


        ' Splitting on a line break followed by "SS" leaves chunks starting with "ID", which hold
        ' one network name each, whatever letters the name holds.
        Dim Infos() As String = wifi.Split({vbNewLine & "SS"}, StringSplitOptions.None)

        For Each item As String In Infos
            If item.IndexOf("ID") = 0 Then
                Try
                    ' Takes text after the first colon up to the line end; e.g. "ID 1 : Home"
                    ' followed by a line break gives colon index 5 and break index 11, so
                    ' Substring(6, 6) trimmed is "Home". A chunk without a line break throws, and
                    ' the empty Catch skips it.
                    Dim wifiname = item.Substring(item.IndexOf(":") + 1, item.IndexOf(vbNewLine) - item.IndexOf(":")).Trim
                    cmbwifiname.Items.Add(wifiname)

                Catch ex As Exception

                End Try
            End If
        Next


    End Sub


    ''' <summary>
    ''' Asks for records between the two picked dates; results arrive in device_OnDataResponse,
    ''' which closes the overlay. Also called with Nothing arguments after the info response. A
    ''' missing date or a failed call shows the error box.
    ''' </summary>
    Private Sub btnsagimyap_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Try
            device.GetDeviceData(dtimebas.SelectedDate, dtimebit.SelectedDate, cbsagimaraligi.Text.Split(" ")(0))
            ucbusy.ShowThis(grdgrafik, "Lütfen Bekleyiniz.")
        Catch ex As Exception
            MsgBox("Data alım işlemi yapılamadı.")
        End Try

    End Sub

    Private Sub vbtnkur_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        ' Repeats until SetupDevice succeeds or the failure count passes 2; the count is reset
        ' when either happens, so every press gets three attempts.
        While True

            ' Rebuilt on every attempt from the current field text, so each retry sends the same
            ' values.
            Dim deviceinfo As New DeviceInfo

            ' Unless ticked, the unit's own time is kept, so no clock line is sent.
            If cbtarihsaat.IsChecked = True Then
                deviceinfo.Tarih = Now
            Else
                deviceinfo.Tarih = device.DeviceInfo.Tarih
            End If

            deviceinfo.Wifi = cmbwifiname.Text
            deviceinfo.WifiPass = txtwifipass.Text
            deviceinfo.DeviceName = txtcihazbilgisi.Text
            deviceinfo.LocalIp = txtip.Text
            deviceinfo.UserName = txtusername.Text
            deviceinfo.UserPass = txtuserpass.Text
            deviceinfo.Phone1 = txtphone1.Text
            deviceinfo.Phone2 = txtphone2.Text
            deviceinfo.OrtamSicaklikAlarm.AlarmMax = txtomax.Text
            deviceinfo.OrtamSicaklikAlarm.AlarmMin = txtomin.Text
            deviceinfo.BuzSicaklikAlarm.AlarmMax = txtbmax.Text
            deviceinfo.BuzSicaklikAlarm.AlarmMin = txtbmin.Text
            deviceinfo.NemAlarm.AlarmMax = txtnmax.Text
            deviceinfo.NemAlarm.AlarmMin = txtnmin.Text
            deviceinfo.DeviceSerial = txtdeviceserial.Text
            deviceinfo.SetupDate = txtsetupdate.Text


            If device.SetupDevice(deviceinfo) Then
                kurmadeneme = 0
                MsgBox("Kurulma İşlemi Tamamlandı.")
                Exit While
            Else
                kurmadeneme = kurmadeneme + 1

                If kurmadeneme > 2 Then
                    kurmadeneme = 0
                    MsgBox("Hata, Kurulamadı. Lütfen Tekrar Deneyiniz.")
                    Exit While
                End If
            End If

        End While
    End Sub


    ''' <summary>
    ''' Keeps only records stamped before the current time, so future-dated rows never reach the
    ''' chart or table; the overlay closes whether or not the response is an error.
    ''' </summary>
    Private Sub device_OnDataResponse(sender As Object, e As brarevo_device_01.ResponseListReturn(Of vDataType)) Handles device.OnDataResponse
        If Not e.IsError Then
            listdata = New List(Of vDataType)
            For i As Integer = 0 To e.ListData.Count - 1
                If e.ListData(i).Tarih < Now Then
                    listdata.Add(e.ListData(i))
                End If
            Next
            GrafikUpdate()
            vbtntablo.Visibility = Windows.Visibility.Visible
        End If
        ucbusy.CloseThis()
    End Sub


    Private Sub device_OnInfoResponse(sender As Object, e As brarevo_device_01.ResponseReturn) Handles device.OnInfoResponse
        If e.IsError Then
            MsgBox("Bağlantı Kurulamadı Lütfen Sonra Tekrar Deneyiniz.")
            Me.DialogResult = False
            Me.Close()
        Else
            txttarih.Text = device.DeviceInfo.Tarih.ToShortDateString & " " & device.DeviceInfo.Tarih.ToLongTimeString
            cmbwifiname.Text = device.DeviceInfo.Wifi
            txtwifipass.Text = device.DeviceInfo.WifiPass
            txtcihazbilgisi.Text = device.DeviceInfo.DeviceName
            txtip.Text = device.DeviceInfo.LocalIp
            txtusername.Text = device.DeviceInfo.UserName
            txtuserpass.Text = device.DeviceInfo.UserPass
            txtphone1.Text = device.DeviceInfo.Phone1
            txtphone2.Text = device.DeviceInfo.Phone2
            txtomax.Text = device.DeviceInfo.OrtamSicaklikAlarm.AlarmMax
            txtomin.Text = device.DeviceInfo.OrtamSicaklikAlarm.AlarmMin
            txtbmax.Text = device.DeviceInfo.BuzSicaklikAlarm.AlarmMax
            txtbmin.Text = device.DeviceInfo.BuzSicaklikAlarm.AlarmMin
            txtnmax.Text = device.DeviceInfo.NemAlarm.AlarmMax
            txtnmin.Text = device.DeviceInfo.NemAlarm.AlarmMin
            txtsetupdate.Text = device.DeviceInfo.SetupDate
            txtdeviceserial.Text = device.DeviceInfo.DeviceSerial
            txtstatus.Text = device.DeviceInfo.Status

            ' A device year of 2010 or earlier is treated as an unset clock, so no data is fetched
            ' automatically.
            If device.DeviceInfo.Tarih.Year > 2010 Then
                ' Requests a window ending at the device's own time, e.g. device day 20 gives a
                ' start on day 11.
                dtimebas.SelectedDate = device.DeviceInfo.Tarih.AddDays(-9)
                dtimebit.SelectedDate = device.DeviceInfo.Tarih
                ' Closed here because btnsagimyap opens its own overlay on grdgrafik.
                ucbusy.CloseThis()
                btnsagimyap_MouseLeftButtonUp(Nothing, Nothing)
            Else
                ucbusy.CloseThis()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Counts clicks on the label; from the fourth click on, the serial and setup-date fields
    ''' become editable.
    ''' </summary>
    Dim cihaztiklama As Integer = 0

    Private Sub Label_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If cihaztiklama > 2 Then
            txtdeviceserial.IsEnabled = True
            txtsetupdate.IsEnabled = True

            If String.IsNullOrEmpty(txtsetupdate.Text) Then
                ' Builds ddMMyy from the current time, e.g. day 5 and month 11 give "0511"
                ' followed by the year minus 2000.
                txtsetupdate.Text = GetBasStr(Now.Day) & GetBasStr(Now.Month) & (Now.Year - 2000).ToString
            End If
        End If
        cihaztiklama = cihaztiklama + 1
    End Sub


    ''' <summary>
    ''' Opens the table modally over the same list the chart uses, so changes made there to the list
    ''' object affect later redraws.
    ''' </summary>
    Private Sub vbtntablo_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles vbtntablo.MouseLeftButtonUp
        Dim newfrm As New frmTablo
        newfrm.myDataList = listdata
        newfrm.ShowDialog()
    End Sub
End Class
