' Discovers HTTP devices on the local /24 subnet and sends typed numbers to them.
' RefreshLocalDevices scans in background threads and fills ListLocalDevices, raising
' OnLocalDevicesRefreshed for each new device. The Loaded handler marshals that event to the UI
' thread to turn lbl1 or lbl2 green, and starts a timer that rescans while fewer than two devices
' are known. Pressing Enter in txtnum1 or txtnum2 logs the typed text and calls the matching send
' handler, which parses the row's two boxes and sends the first number to each device that
' identified itself as "1" or "3". Loops over the shared list and additions to it run under
' SyncLock on the list.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading


Partial Public Class frmNumarator
    ''' <summary>
    ''' Shared list of discovered devices; entries are only added, never removed, so its count only
    ''' grows.
    ''' </summary>
    Public ListLocalDevices As New List(Of Cihaz)
    Public Class Cihaz
        Public adi As String
        Public ip As String
    End Class
    ''' <summary>
    ''' Raised from a probe thread after each new device is added, so handlers must marshal to the
    ''' UI thread themselves.
    ''' </summary>
    Public Event OnLocalDevicesRefreshed()
    ''' <summary>
    ''' Returns at once; a worker thread derives the subnet prefix and then starts one probe thread
    ''' per host number, so results arrive later through OnLocalDevicesRefreshed.
    ''' </summary>
    Public Sub RefreshLocalDevices()
        Dim worker As System.Threading.Thread = New System.Threading.Thread(Sub()
                                       Dim hostEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName)
                                       Dim ipStr As String = ""
                                       ' When the host has several IPv4 addresses, the last one in
                                       ' AddressList decides the subnet; with none, ipStr stays
                                       ' empty and the probe URLs carry no scheme or prefix.
                                       For Each ip As System.Net.IPAddress In hostEntry.AddressList
                                           If (ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork) Then
                                               ipStr = ip.ToString
                                               Dim ipSplit As String() = ipStr.Split("."c)
                                               If ipSplit.Length = 4 Then
                                                   ipStr = "http://" + ipSplit(0) + "." + ipSplit(1) + "." + ipSplit(2) + "."
                                               End If
                                           End If
                                       Next
                                       ' Probes hosts 1 to 254, skipping .0 and .255, and launches
                                       ' one thread every 100 ms, so starting all probes takes
                                       ' about 25 seconds.
                                       For ipNumber As Integer = 1 To 254
                                           Dim probe As New System.Threading.Thread(Sub(i As Integer)
                                                                                    Try
                                                                                        Dim httpRequest As System.Net.WebRequest
                                                                                        httpRequest = Net.HttpWebRequest.Create(ipStr + i.ToString + ":80/?info=")
                                                                                        ' A timeout, refused connection or HTTP error status
                                                                                        ' lands in the Catch below, so silent hosts simply
                                                                                        ' leave no entry.
                                                                                        httpRequest.Timeout = 2000
                                                                                        Dim sr As System.IO.StreamReader = New System.IO.StreamReader(httpRequest.GetResponse.GetResponseStream)
                                                                                        Dim sonuc As String = sr.ReadToEnd
                                                                                        sr.Close()
                                                                                        ' An empty reply is not treated as a device, so only
                                                                                        ' hosts that answer with text get listed.
                                                                                        If Not String.IsNullOrEmpty(sonuc) Then
                                                                                            ' Devices are matched by URL, so a repeated scan
                                                                                            ' does not add the same device twice. The lock
                                                                                            ' keeps other scan threads and the UI out meanwhile.
                                                                                            SyncLock ListLocalDevices
                                                                                            For Each device As Cihaz In ListLocalDevices
                                                                                                If device.ip = (ipStr + i.ToString + ":80") Then
                                                                                                    ' Exit Sub leaves the whole probe, which releases
                                                                                                    ' the lock and skips the event for an already known
                                                                                                    ' device.
                                                                                                    Exit Sub
                                                                                                End If
                                                                                            Next
                                                                                            Dim newDevice As New Cihaz
                                                                                            newDevice.adi = sonuc
                                                                                            newDevice.ip = ipStr + i.ToString + ":80"
                                                                                            ListLocalDevices.Add(newDevice)
                                                                                            End SyncLock
                                                                                            ' Raised after the lock is released, so the UI
                                                                                            ' handler can take the same lock without waiting on
                                                                                            ' this thread.
                                                                                            RaiseEvent OnLocalDevicesRefreshed()
                                                                                        End If

                                                                                    Catch ex As Exception

                                                                                        ' IP YOK
                                                                                    End Try


                                                                                End Sub)
                                           ' Each probe is a separate thread; a later scan can
                                           ' overlap these, and the URL check above keeps repeats
                                           ' out of the list.
                                           probe.Start(ipNumber)
                                           System.Threading.Thread.Sleep(100)
                                       Next
                                   End Sub)
        worker.Start()
    End Sub


    ''' <summary>
    ''' End terminates the whole process, which also stops the scan worker and any probe threads
    ''' still waiting on their requests.
    ''' </summary>
    Sub frmNumarator_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        End
    End Sub
    Sub frmNumarator_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' The handler re-reads the whole list on each event, so the labels reflect every device
        ' found so far; labels are only ever turned green, never reset.
        AddHandler OnLocalDevicesRefreshed, Sub()
                                                ' Invoke runs the update on the UI thread and keeps
                                                ' the raising probe thread waiting until it
                                                ' finishes.
                                                My.Application.Dispatcher.Invoke(Sub()
                                                                                     SyncLock ListLocalDevices
                                                                                     For Each device As Cihaz In ListLocalDevices


                                                                                         ' A device is recognised only by its exact info
                                                                                         ' reply: "1" marks lbl1 and "3" marks lbl2; any
                                                                                         ' other reply is listed but changes no label.
                                                                                         If device.adi = "1" Then
                                                                                             lbl1.Foreground = New SolidColorBrush(System.Windows.Media.Colors.Green)
                                                                                         End If
                                                                                         If device.adi = "3" Then
                                                                                             lbl2.Foreground = New SolidColorBrush(System.Windows.Media.Colors.Green)

                                                                                         End If

                                                                                     Next
                                                                                     End SyncLock
                                                                                 End Sub)
                                            End Sub
        ' Hours, minutes, seconds: the timer ticks every 2 minutes 30 seconds.
        dispatcherYenilemeTimer.Interval = New TimeSpan(0, 2, 30)
        AddHandler dispatcherYenilemeTimer.Tick, Sub(os As Object, es As EventArgs)
                                                     ' Rescans only while fewer than two devices are
                                                     ' known; since devices are never removed, ticks do
                                                     ' nothing once two are found, though the timer keeps
                                                     ' running.
                                                     If ListLocalDevices.Count < 2 Then
                                                         RefreshLocalDevices()
                                                     End If

                                                 End Sub
        ' The first scan starts immediately; the timer's first tick comes 2.5 minutes later.
        RefreshLocalDevices()
        dispatcherYenilemeTimer.Start()

    End Sub

    ''' <summary>
    ''' A DispatcherTimer raises Tick on the UI thread, so the tick handler can start a scan without
    ''' marshalling.
    ''' </summary>
    Public dispatcherYenilemeTimer As New DispatcherTimer

    ''' <summary>
    ''' Last values parsed by the send handlers; they change only when both boxes parse, and
    ''' oncekideger1 and oncekideger3 are copied back into txtnum12 and txtnum22 on Enter.
    ''' </summary>
    Dim oncekideger1 As Integer = 0
    Dim oncekideger2 As Integer = 0
    Dim oncekideger3 As Integer = 0
    Dim oncekideger4 As Integer = 0


    ''' <summary>
    ''' Parses both first-row boxes, then sends the txtnum1 number to every device whose info reply
    ''' was "1", as /?msg=&lt;number&gt;.
    ''' </summary>
    Private Sub btnyaz1_Click(sender As Object, e As RoutedEventArgs) Handles btnyaz1.Click

        Dim yazilabilir1 As Integer = 0
        Dim yazilabilir2 As Integer = 0
        Try
            ' These are implicit string-to-Integer conversions; empty or non-numeric text throws
            ' and ends in the message box without sending anything.
            yazilabilir1 = txtnum1.Text
            yazilabilir2 = txtnum12.Text

            ' Set only after both conversions succeed, so a failed entry keeps the previous
            ' values.
            oncekideger1 = yazilabilir1
            oncekideger2 = yazilabilir2


        Catch ex As Exception
            MsgBox("Lütfen Rakam Giriniz.")
            Exit Sub
        End Try

        ' Each device has its own Try, so one unreachable display does not stop the others. The
        ' lock keeps the scan threads from adding devices meanwhile.
        SyncLock ListLocalDevices
        ' The requests run on the UI thread while the lock is held, each waiting up to 2000 ms,
        ' and probe threads that find a new device wait at their SyncLock until this loop ends.
        For Each device As Cihaz In ListLocalDevices
            Try

                If device.adi = "1" Then
                    Dim httpRequest As System.Net.WebRequest
                    httpRequest = Net.HttpWebRequest.Create(device.ip + "/?msg=" & yazilabilir1)
                    httpRequest.Timeout = 2000
                    Dim sr As System.IO.StreamReader = New System.IO.StreamReader(httpRequest.GetResponse.GetResponseStream)
                    sr.ReadToEnd()
                    sr.Close()

                    ' Cleared only after a device answers, so if no "1" device is known or every
                    ' request fails, the typed number stays for another try.
                    txtnum1.Text = ""
                End If
            Catch ex As Exception

            End Try

        Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Mirror of btnyaz1_Click for the second row: parses txtnum2 and txtnum22 and sends the
    ''' txtnum2 number to devices whose info reply was "3".
    ''' </summary>
    Private Sub btnyaz2_Click(sender As Object, e As RoutedEventArgs) Handles btnyaz2.Click

        Dim yazilabilir3 As Integer = 0
        Dim yazilabilir4 As Integer = 0
        Try
            yazilabilir3 = txtnum2.Text
            yazilabilir4 = txtnum22.Text

            oncekideger3 = yazilabilir3
            oncekideger4 = yazilabilir4

        Catch ex As Exception
            MsgBox("Lütfen Rakam Giriniz.")
            Exit Sub
        End Try

        SyncLock ListLocalDevices
        For Each device As Cihaz In ListLocalDevices
            Try

                If device.adi = "3" Then
                    Dim httpRequest As System.Net.WebRequest
                    httpRequest = Net.HttpWebRequest.Create(device.ip + "/?msg=" & yazilabilir3)
                    httpRequest.Timeout = 2000
                    Dim sr As System.IO.StreamReader = New System.IO.StreamReader(httpRequest.GetResponse.GetResponseStream)
                    sr.ReadToEnd()
                    sr.Close()
                    ' Same rule as the first row: the box empties only after a successful reply.
                    txtnum2.Text = ""
                End If
            Catch ex As Exception

            End Try


        Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' On Enter, txtnum22 first receives the previous successful value, then the current text is
    ''' logged in lst2 and sent. Typing 5 then 7, with both sends succeeding, gives: first Enter
    ''' shows 0 in txtnum22, logs 5 and sends 5; second Enter shows 5, logs 7 and sends 7.
    ''' </summary>
    Private Sub txtnum2_KeyUp(sender As Object, e As KeyEventArgs) Handles txtnum2.KeyUp

        If e.Key = Key.Enter Then

            txtnum22.Text = oncekideger3


            ' The text is logged before parsing, so non-numeric input also appears in lst2 even
            ' though nothing is sent.
            lst2.Items.Add(txtnum2.Text)
            ' sender and e are passed as Nothing; btnyaz2_Click never reads them.
            btnyaz2_Click(Nothing, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Same flow as txtnum2_KeyUp for the first row: txtnum12 gets the previous value from
    ''' oncekideger1, lst1 logs the text and btnyaz1_Click sends it.
    ''' </summary>
    Private Sub txtnum1_KeyUp(sender As Object, e As KeyEventArgs) Handles txtnum1.KeyUp

        If e.Key = Key.Enter Then
            txtnum12.Text = oncekideger1

            lst1.Items.Add(txtnum1.Text)
            btnyaz1_Click(Nothing, Nothing)
        End If
    End Sub
End Class
