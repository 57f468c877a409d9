' Shows the devices in genel.ListLocalDevices as controls and keeps a date-and-time display
' current. On load the window subscribes to genel.OnLocalDevicesRefreshed, starts a one-second
' clock timer, asks for a first refresh, then starts a 90-second refresh timer. Each refresh
' notification rebuilds the device panel through RefreshDevices on the UI thread. The toolbar
' buttons open modal dialogs.
Imports System.ComponentModel

Class MainWindow

    ''' <summary>
    ''' End stops the whole process at once when this window closes, instead of going through the
    ''' normal application shutdown.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        End
    End Sub

    Public dispatcherYenilemeTimer As New System.Windows.Threading.DispatcherTimer
    Public dispatcherSaatTimer As New Windows.Threading.DispatcherTimer

    Private Sub MainWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Invoke moves the rebuild onto the UI thread, because the event may be raised from other
        ' threads.
        AddHandler genel.OnLocalDevicesRefreshed, Sub() My.Application.Dispatcher.Invoke(Sub() RefreshDevices())

        ' New TimeSpan(0, 1, 30) is 1 minute 30 seconds, so the list is refreshed every 90
        ' seconds.
        dispatcherYenilemeTimer.Interval = New TimeSpan(0, 1, 30)
        AddHandler dispatcherYenilemeTimer.Tick, AddressOf RefreshTimer
        dispatcherSaatTimer.Interval = New TimeSpan(0, 0, 1)
        AddHandler dispatcherSaatTimer.Tick, AddressOf SaatTimer
        dispatcherSaatTimer.Start()

        ' The first refresh runs right away, so the list does not wait 90 seconds for the first
        ' timer tick.
        genel.RefreshLocalDevices()

        dispatcherYenilemeTimer.Start()
    End Sub

    Private Shared Sub RefreshTimer(os As Object, es As EventArgs)
        genel.RefreshLocalDevices()
    End Sub

    Private Sub SaatTimer(os As Object, es As EventArgs)
        lblgeneltargun.Content = Now.Day
        ' Month runs from 1 to 12, so January maps to index 0.
        lblgentaray.Content = genel.sTarihAy(Now.Month - 1)
        lblgeneltaryil.Content = Now.Year
        lblgeneltarsaat.Content = Now.ToLongTimeString
        ' DayOfWeek counts Sunday as 0, so adding 6 and taking mod 7 maps Monday to 0 and Sunday
        ' to 6.
        lblgeneltargunyazi.Content = genel.sTarihGun((Now.DayOfWeek + 6) Mod 7).ToString
    End Sub

    Public Sub RefreshDevices()
        gridlst.Children.Clear()
        ' The lock keeps the scanner threads from adding devices meanwhile.
        SyncLock genel.ListLocalDevices
        For Each ipone As String In genel.ListLocalDevices
            ' Each address string gets its own control, set up for a local-network connection.
            Dim item As New uc_device
            item.SetConfig(brarevo_device_01.ConnectType.UseLocalNetwork, ipone)
            gridlst.Children.Add(item)
        Next
        End SyncLock
    End Sub

    Private Sub vbtnhakkinda_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles vbtnhakkinda.MouseLeftButtonUp
        Dim frm As New frmAbout
        frm.ShowDialog()
    End Sub

    Private Sub vbtncihazlar_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles vbtncihazlar.MouseLeftButtonUp
        Dim frm As New frmDevices
        frm.ShowDialog()
    End Sub

    Private Sub vbtnserial_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles vbtnserial.MouseLeftButtonUp
        Dim frm As New frmSelectSerial
        frm.ShowDialog()
    End Sub
End Class
