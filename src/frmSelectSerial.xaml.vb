' Lists connection targets, which are local network hosts from the shared genel.ListLocalDevices
' and each serial port on the machine, and opens a frmDeviceItem dialog for the row that is
' double-clicked. Each row is a listitem: its label is what the list shows, and its Tag is passed
' on as Host. Loading subscribes RefreshLocalDevices to genel.OnLocalDevicesRefreshed and closing
' unsubscribes it, so host rows can arrive while the window is open.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Public Class frmSelectSerial
    Dim mythd As System.Threading.Thread
    ''' <summary>
    ''' Pairs the label shown in the list with the connection string kept in Tag. ToString returns
    ''' only the label.
    ''' </summary>
    Public Class listitem
        Dim _mystr As String = ""
        Public Tag As Object

        Public Sub New(ByVal str As String, ByVal _tag As Object)
            Me.Tag = _tag
            _mystr = str
        End Sub
        Public Overrides Function ToString() As String

            Return _mystr
        End Function
    End Class
    Public Sub RefreshLocalDevices()
        ' Dispatcher.Invoke marshals the update to the UI thread, since this also runs from the
        ' OnLocalDevicesRefreshed handler. A device already listed is not added again.
        Application.Current.Dispatcher.Invoke((Sub()
                                                   ' Holding the lock on the shared list for the whole
                                                   ' loop stops code that locks the same list from
                                                   ' changing it mid-enumeration.
                                                   SyncLock genel.ListLocalDevices
                                                   If genel.ListLocalDevices.Count > 0 Then
                                                       For Each dev As String In genel.ListLocalDevices

                                                           If Not Me.lbserials.Items.OfType(Of listitem).Any(Function(x) dev.Equals(x.Tag)) Then Me.lbserials.Items.Add(New listitem("HOST : " & dev & vbCrLf & "Port : 8080" & vbCrLf & "TCP Socket, Http Port", dev))


                                                       Next

                                                   End If
                                                   End SyncLock
                                               End Sub))
    End Sub
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        AddHandler genel.OnLocalDevicesRefreshed, AddressOf Me.RefreshLocalDevices
        Me.RefreshLocalDevices()
        If System.IO.Ports.SerialPort.GetPortNames.Length > 0 Then
            For Each s As String In System.IO.Ports.SerialPort.GetPortNames
                ' Each port is offered twice, once per baud rate, and its Tag is the name and rate
                ' joined by a colon. For example, COM3 gives COM3:115200 and COM3:74880.
                Me.lbserials.Items.Add(New listitem("Port Adı : " & s & vbCrLf & "Port Baud : 115200" & vbCrLf & "Port Info : 8bit, Stop bit Enable, Parity : none", s & ":115200"))

                Me.lbserials.Items.Add(New listitem("Port Adı : " & s & vbCrLf & "Port Baud : 74880" & vbCrLf & "Port Info : 8bit, Stop bit Enable, Parity : none", s & ":74880"))

            Next

        End If

    End Sub

    Private Sub SeciliCihaziAc(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)


        If Not Me.lbserials.SelectedIndex = -1 Then
            Dim baglanti As String = Me.lbserials.SelectedItem.Tag
            Dim f As New frmDeviceItem()
            ' Only a Tag that starts with http picks network mode. Anything else, including a
            ' serial row's name:baud, goes serial. Both modes pass Tag unchanged as Host.
            If baglanti.IndexOf("http") = 0 Then
                f.IsConnectType = frmDeviceItem.ConnectType.UseLocalNetwork
                f.Host = baglanti
            Else
                f.IsConnectType = frmDeviceItem.ConnectType.UseSerial
                f.Host = baglanti
            End If

            ' ShowDialog blocks until the device window closes.
            f.ShowDialog()

        End If
    End Sub

    Private Sub lbserials_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lbserials.MouseDoubleClick
        ' SeciliCihaziAc reads neither of its arguments.
        Me.SeciliCihaziAc(Nothing, Nothing)

    End Sub

    Private Sub frmSelectSerial_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' The delegate must match the one added on load, so the event stops calling into the
        ' closed window.
        RemoveHandler genel.OnLocalDevicesRefreshed, AddressOf Me.RefreshLocalDevices
        Try
            mythd.Abort()
        Catch ex As Exception

        End Try
    End Sub
End Class
