' Shows one device's readings and keeps polling it through two one-second DispatcherTimers that
' hand control to each other. yenile asks Device01 for all info and starts the retry countdown. If
' no successful OnInfoResponse arrives within 30 ticks, that countdown calls yenile again. A
' successful response fills the labels and switches to the 120-tick refresh countdown, which calls
' yenile when it expires. baglantitimergorevi is the one place that starts and stops the timers,
' records TimerDurumu and raises TimerDurumlariDegisti, and the start/stop link toggles between
' LimDurdur and a fresh yenile.
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class uc_device

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive its events; it exists from
    ''' construction, before SetConfig supplies a host.
    ''' </summary>
    Public WithEvents Device01 As New brarevo_device_01

    ''' <summary>
    ''' The settings are also kept in this control's fields because the status texts and the details
    ''' dialog read host and conn_type from here; the first poll starts at once.
    ''' </summary>
    Public Sub SetConfig(_conntype As brarevo_device_01.ConnectType, _host As String)
        conn_type = _conntype
        host = _host

        Device01.SetConfig(_conntype, host)

        yenile()
    End Sub

    Public host As String
    Public conn_type As brarevo_device_01.ConnectType

    Public dispatcherYenilemeTimer As DispatcherTimer
    Public dispatcherYenidenBaglantiDenemeTimer As DispatcherTimer

    ''' <summary>
    ''' Alpha and step for the orange pulse; the step flips sign at the ends, so the alpha swings
    ''' between 0 and 201.
    ''' </summary>
    Dim iletisimegecemedialrmred As Integer = 0
    Dim iletisimegecemedialarmi1 As Integer = 1

    ''' <summary>
    ''' Same pulse scheme for the red alarm, over the 0 to 255 alpha range.
    ''' </summary>
    Dim alrmred As Integer = 0
    Dim alarmi1 As Integer = 1

    ''' <summary>
    ''' Retry countdown state: seconds elapsed (the trigger is at 30) and a 0 to 2 index for the
    ''' animated dots.
    ''' </summary>
    Dim yenidendeneme_timeritime As Integer = 0
    Dim yenidendeneme_timeriplus As Integer = 0
    Dim yenidendeneme_sayisi As Integer = 0

    ''' <summary>
    ''' Seconds elapsed in the 120-second refresh countdown.
    ''' </summary>
    Dim limyenilemetime As Integer = 0

    Private Sub iletisimegecemedialarmtimer(ByVal sender As Object, ByVal e As EventArgs)

        iletisimegecemedialrmred += iletisimegecemedialarmi1

        ' Example: from 200 with step +1 the value becomes 201 and the step turns to -1; later
        ' ticks count down to 0, where it turns back to +1.
        If iletisimegecemedialrmred > 200 Then
            iletisimegecemedialarmi1 = -1
        ElseIf iletisimegecemedialrmred < 1 Then
            iletisimegecemedialarmi1 = 1
        End If

        Background = New SolidColorBrush(Color.FromArgb(iletisimegecemedialrmred, 255, 118, 55))

    End Sub
    Private Sub alarmtimer(ByVal sender As Object, ByVal e As EventArgs)


        alrmred += alarmi1

        ' Reversing at 255 keeps the Integer within the Byte range that Color.FromArgb takes.
        If alrmred > 254 Then
            alarmi1 = -1
        ElseIf alrmred < 1 Then
            alarmi1 = 1
        End If

        Background = New SolidColorBrush(Color.FromArgb(alrmred, 255, 55, 55))


    End Sub

    ''' <summary>
    ''' Both timers get one-second intervals, but neither is started here; they run only after
    ''' baglantitimergorevi starts one.
    ''' </summary>
    Public Sub New()

        InitializeComponent()

        dispatcherYenilemeTimer = New System.Windows.Threading.DispatcherTimer
        AddHandler dispatcherYenilemeTimer.Tick, AddressOf limyenilemetimertick : dispatcherYenilemeTimer.Interval = New TimeSpan(0, 0, 0, 1)


        dispatcherYenidenBaglantiDenemeTimer = New System.Windows.Threading.DispatcherTimer
        AddHandler dispatcherYenidenBaglantiDenemeTimer.Tick, AddressOf yenidendenemetimertick : dispatcherYenidenBaglantiDenemeTimer.Interval = New TimeSpan(0, 0, 0, 1)


        ' One manual tick shows the connecting text and sets the retry progress bar to 1 before
        ' any timer runs, while host is still unset.
        yenidendenemetimertick(Nothing, Nothing)

    End Sub

    Private Sub yenidendenemetimertick(ByVal sender As Object, ByVal e As EventArgs)

        ' Exceptions are caught and discarded, so a failing tick does not stop the timer.
        Try

            yenidendeneme_timeritime += 1

            yenidendeneme_timeriplus += 1
            ' The dot index cycles 1, 2, 0, 1 and so on, so the label shows two, three, then one
            ' dot.
            If yenidendeneme_timeriplus > 2 Then
                yenidendeneme_timeriplus = 0
            End If
            If yenidendeneme_timeriplus = 0 Then
                lblislembilgi.Text = host + " " + "Bağlanılıyor."
            ElseIf yenidendeneme_timeriplus = 1 Then
                lblislembilgi.Text = host + " " + "Bağlanılıyor.."
            ElseIf yenidendeneme_timeriplus = 2 Then
                lblislembilgi.Text = host + " " + "Bağlanılıyor..."
            End If

            pbislem.MaxValue = 30
            pbislem.ProgressValue = yenidendeneme_timeritime

            ' On the 30th tick the countdown restarts and yenile sends a new request, which also
            ' resets these counters and restarts this timer.
            If yenidendeneme_timeritime > 29 Then
                yenidendeneme_timeritime = 0
                yenidendeneme_timeriplus = 0

                yenile()

            End If


        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Counts seconds since the last successful response. On the 120th tick yenile polls again,
    ''' which stops this timer and starts the retry countdown.
    ''' </summary>
    Private Sub limyenilemetimertick(ByVal sender As Object, ByVal e As EventArgs)


        limyenilemetime += 1

        Dim maxsaniye As Integer = 120
        pbyenileme.MaxValue = maxsaniye
        pbyenileme.ProgressValue = limyenilemetime

        If limyenilemetime > maxsaniye - 1 Then
            yenile()
            limyenilemetime = 0
        End If

    End Sub


    ''' <summary>
    ''' Begins one poll cycle. The retry countdown starts only after the request call returns, so if
    ''' GetDeviceAllInfo throws, the exception is swallowed and this call starts no timer.
    ''' </summary>
    Public Sub yenile()
        Try

            lblislembilgi.Text = host + " " + "bağlanılmaya çalışılıyor..."
            Device01.GetDeviceAllInfo()

            baglantitimergorevi(TimerDurumlari.YenidenDenemeBaslat)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The first four states each start or stop one countdown; LimDurdur stops both and marks the
    ''' control as halted.
    ''' </summary>
    Public Enum TimerDurumlari
        YenidenDenemeBaslat
        YenidenDenemeDurdur

        LimYenilemeBaslat
        LimYenilemeDurdur

        LimDurdur
    End Enum
    Public Event TimerDurumlariDegisti(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <summary>
    ''' Holds the last state passed to baglantitimergorevi; the start/stop link reads it to decide
    ''' whether to resume or stop.
    ''' </summary>
    Public Property TimerDurumu As TimerDurumlari

    ''' <summary>
    ''' Each Baslat state also stops the other timer, so this method never leaves both countdowns
    ''' running.
    ''' </summary>
    Public Sub baglantitimergorevi(i1 As TimerDurumlari)

        TimerDurumu = i1


        If i1 = TimerDurumlari.YenidenDenemeBaslat Then


            yenidendeneme_timeritime = 0
            yenidendeneme_timeriplus = 0

            dispatcherYenidenBaglantiDenemeTimer.Start()
            dispatcherYenilemeTimer.Stop()

            limyenilemetime = 0


        ElseIf i1 = TimerDurumlari.YenidenDenemeDurdur Then

            yenidendeneme_timeritime = 0
            yenidendeneme_timeriplus = 0

            ' A fully transparent background clears any alarm pulse tint.
            Background = New SolidColorBrush(Color.FromArgb(0, 0, 0, 0))

            dispatcherYenidenBaglantiDenemeTimer.Stop()

            pbislem.ProgressValue = 0

        ElseIf i1 = TimerDurumlari.LimYenilemeBaslat Then


            yenidendeneme_timeritime = 0
            yenidendeneme_timeriplus = 0

            Background = New SolidColorBrush(Color.FromArgb(0, 0, 0, 0))

            dispatcherYenidenBaglantiDenemeTimer.Stop()


            limyenilemetime = 0
            dispatcherYenilemeTimer.Start()

            pbislem.ProgressValue = 0
            lblislembilgi.Text = host + " " + "bağlanıldı."


        ElseIf i1 = TimerDurumlari.LimYenilemeDurdur Then


            limyenilemetime = 0
            dispatcherYenilemeTimer.Stop()
            pbyenileme.ProgressValue = 0

        ElseIf i1 = TimerDurumlari.LimDurdur Then

            yenidendeneme_timeritime = 0
            yenidendeneme_timeriplus = 0

            Background = New SolidColorBrush(Color.FromArgb(0, 0, 0, 0))

            dispatcherYenidenBaglantiDenemeTimer.Stop()


            limyenilemetime = 0
            dispatcherYenilemeTimer.Stop()

            pbyenileme.ProgressValue = 0
            pbislem.ProgressValue = 0

            dispatcherYenilemeTimer.Stop()

            lblislembilgi.Text = "iletişim Durduruldu."

            vlinkbtn_baslat_durdur.Content = "Başlat"

            RaiseEvent TimerDurumlariDegisti(Nothing, Nothing)

            ' Returning early keeps the link text as "Başlat" and leaves Yenileme unchanged; every
            ' other state falls through to the code below.
            Exit Sub
        End If


        ' Every state except LimDurdur reaches this point, so the link offers "Durdur".
        vlinkbtn_baslat_durdur.Content = "Durdur"
        Yenileme = True
        RaiseEvent TimerDurumlariDegisti(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Set to True on each state change other than LimDurdur; no code in this control sets it to
    ''' False.
    ''' </summary>
    Public Property Yenileme As Boolean = True

    Private Sub Device01_OnDataResponse(ByVal sender As Object, ByVal e As brarevo_device_01.ResponseListReturn(Of vDataType)) Handles Device01.OnDataResponse

    End Sub

    Private Sub Device01_OnInfoResponse(ByVal sender As Object, ByVal e As brarevo_device_01.ResponseReturn) Handles Device01.OnInfoResponse

        ' After an error the retry countdown keeps running, so the next request is made when it
        ' reaches 30 seconds.
        If e.IsError = True Then
            Exit Sub
        End If

        lbldevicename.Content = Device01.DeviceInfo.DeviceName
        lbltarih.Content = Device01.DeviceInfo.Tarih.ToShortDateString + " " + Device01.DeviceInfo.Tarih.ToLongTimeString

        lblortamsicaklik.Content = "Ortam Sıcaklık : " & Device01.DeviceInfo.OrtamSicaklik & " C"
        lblortamnem.Content = "Nem : " & Device01.DeviceInfo.OrtamNem & "%"

        'Buz dolabı
        lblbuzdolabisicaklik.Content = "Buzdolabı Sıcaklık : " & Device01.DeviceInfo.BuzdolabiSicaklik & " C"

        ' Switching to the refresh countdown stops the retry timer, clears any tint and shows the
        ' connected text.
        baglantitimergorevi(TimerDurumlari.LimYenilemeBaslat)

    End Sub

    Private Sub vlinkbtn_baslat_durdur_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles vlinkbtn_baslat_durdur.MouseLeftButtonUp
        ' LimDurdur means both timers were stopped, so a click restarts with a fresh poll; in any
        ' other state a click stops both.
        If TimerDurumu = TimerDurumlari.LimDurdur Then
            yenile()
        Else
            baglantitimergorevi(TimerDurumlari.LimDurdur)
        End If
    End Sub

    Private Sub vlinkbtndurum_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles vlinkbtndurum.MouseLeftButtonUp

        ' The details dialog opens only for local-network connections; for other connection types
        ' the click does nothing.
        If Me.conn_type = brarevo_device_01.ConnectType.UseLocalNetwork Then

            Dim frm1 As New frmDeviceItem
            frm1.IsConnectType = frmDeviceItem.ConnectType.UseLocalNetwork
            frm1.Host = Me.host
            frm1.ShowDialog()

        End If

    End Sub
End Class
