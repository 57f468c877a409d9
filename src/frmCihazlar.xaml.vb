' Reads numeric lines from one or more serial ports and plots each port as its own line on a chart
' over time. The user builds a list of "port_baud" entries. Başlat opens each one through ekle,
' which starts a reader thread per port. Each reader hands its values to the UI thread, which
' appends them to that port's list in lstsportgrafik and refreshes the chart. Durdur, or closing
' the window, closes the ports and so ends the readers, and Tablo prints the stored values side by
' side, one column per port.
Imports System.IO.Ports
Imports System.Threading
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Threading

Imports Microsoft.Research.DynamicDataDisplay
Imports Microsoft.Research.DynamicDataDisplay.Charts
Imports Microsoft.Research.DynamicDataDisplay.Markers
Imports Microsoft.Research.DynamicDataDisplay.Filters
Imports Microsoft.Research.DynamicDataDisplay.DataSources
Imports System.Windows.Threading.DispatcherTimer
Imports System.Net.NetworkInformation
Imports System.Windows.Media
Imports System.Windows.Controls

Class frmCihazlar

    ''' <summary>
    ''' Line colours, filled by GrafikUpdate. ekle indexes into this list with Mod, so GrafikUpdate
    ''' must have run before any port is added, since a zero count would make the Mod throw. It runs
    ''' in Loaded.
    ''' </summary>
    Dim clr As List(Of Color) = New List(Of Color)

    ''' <summary>
    ''' One entry per open port, keyed by its port name, holding the port, its value list and the
    ''' data source the chart reads.
    ''' </summary>
    Dim lstsportgrafik As New Dictionary(Of String, SPortGrafik)

    ''' <summary>
    ''' The most points kept per port, and also the last row index the table prints. Başlat reads it
    ''' from txtdatasayisi.
    ''' </summary>
    Public datasayisi As Integer = 1000

    Structure GrafikDatasi
        Public tarih As DateTime
        Public value As Double
    End Structure

    Enum ConnectType As Integer
        UseSerial = 1
        UseLocalNetwork = 2
        UseAccount = 3
    End Enum

    Dim ucbusy As New uc_simple_busy

    Public WithEvents device As New brarevo_device_01


    Dim GrafikData As New Dictionary(Of String, List(Of GrafikDatasi))

    Dim grphseviye As LineGraph = Nothing
    Dim grphdebi As LineGraph = Nothing
    Dim grphanlikseviye As LineGraph = Nothing

    Public IsConnectType As ConnectType = Nothing

    Public Host As String
    Public Baud As String

    ''' <summary>
    ''' Ties an open port to its stored values. ekle replaces both default lists so that lstdata
    ''' wraps the same list as mylistdata, which is why appending to mylistdata shows on the chart.
    ''' </summary>
    Class SPortGrafik
        Public sport As SerialPort
        Public name As String
        Public mylistdata As List(Of vDataType) = New List(Of vDataType)
        Public lstdata As EnumerableDataSource(Of vDataType) = New EnumerableDataSource(Of vDataType)(New List(Of vDataType))
    End Class

    Dim listdata As List(Of vDataType) = New List(Of vDataType)

    ''' <summary>
    ''' Pads a number below 10 to two digits, e.g. 7 gives "07" and 12 gives "12".
    ''' </summary>
    Function GetBasStr(ByVal i As Integer) As String
        If i < 10 Then
            Return "0" + i.ToString
        Else
            Return i
        End If

    End Function


    Sub GrafikUpdate()
        ' Removing a child shifts the later ones down, so after each removal the scan starts over
        ' from index 0. The loop leaves only when a full pass finds no LineGraph.
        Do
            For i As Integer = 0 To plotter.Children.Count - 1
                If TypeOf plotter.Children(i) Is LineGraph Then
                    plotter.Children.RemoveAt(i)
                    Continue Do
                End If
            Next
            Exit Do
        Loop

        ' ekle picks a colour by list-box position, and positions past the last colour start over
        ' from the first.
        clr.Add(Color.FromArgb(255, 55, 125, 255))
        clr.Add(Color.FromArgb(255, 153, 255, 51))
        clr.Add(Color.FromArgb(255, 255, 150, 125))
        clr.Add(Color.FromArgb(255, 0, 0, 0))

        plotter.FitToView()

    End Sub

    Private Sub frmCihazlar_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        Try
            ' Any error while listing ports or selecting the first one is swallowed, leaving the
            ' combo box as far as it got.
            For Each x In My.Computer.Ports.SerialPortNames
                cbserial.Items.Add(x)
            Next

            cbserial.SelectedIndex = 0
        Catch ex As Exception

        End Try


        ' Runs netsh to list nearby wireless networks, reading all of its output before waiting
        ' for exit, since waiting first could stall once the output buffer fills.
        Dim p As New Process
        p.StartInfo.CreateNoWindow = True
        p.StartInfo.FileName = "netsh"
        p.StartInfo.Arguments = "wlan show networks mode=ssid"
        p.StartInfo.RedirectStandardOutput = True
        p.StartInfo.UseShellExecute = False
        p.Start()

        Dim gecici As String = p.StandardOutput.ReadToEnd

        p.WaitForExit()
        p.Dispose()

        Dim varlist As New List(Of String)
        ' Splitting on a line break followed by "SS" turns each "SSID n : name" line into a chunk
        ' starting with "ID". The name runs from after the colon to the line break, and Trim drops
        ' the carriage return.
        Dim agiplist() As String = gecici.Split({vbCrLf & "SS"}, StringSplitOptions.None)

        For Each agi As String In agiplist
            ' The header text before the first SSID line doesn't start with "ID" and is skipped. A
            ' chunk whose substring bounds fail is dropped by the catch.
            If agi.IndexOf("ID") = 0 Then
                Try
                    Dim a As String = agi.Substring(agi.IndexOf(":") + 1, agi.IndexOf(vbCrLf) - agi.IndexOf(":")).Trim()
                    varlist.Add(a)
                Catch ex As Exception

                End Try
            End If
        Next


        ' Eight sample points, one a day from seven days ago up to now, with day i giving the
        ' value i to all three fields.
        Dim tt As DateTime = Now.AddDays(-7)
        For i As Integer = 0 To 7
            Dim mm As New vDataType
            mm.Tarih = tt.AddDays(i)
            mm.BuzSicaklik = i
            mm.OrtamNem = i
            mm.OrtamSicaklik = i
            listdata.Add(mm)
        Next

        GrafikUpdate()

    End Sub

    Private Sub btnekle_Click(sender As Object, e As RoutedEventArgs) Handles btnekle.Click
        ' Entries are stored as "port_baud", e.g. COM3 and 9600 give "COM3_9600". Başlat splits
        ' them on the underscore.
        lstboxserial.Items.Add(cbserial.Text & "_" & txtbaud.Text)
    End Sub

    ''' <summary>
    ''' Opens one port, starts its reader thread and adds its line to the chart. index picks the
    ''' line colour.
    ''' </summary>
    Sub ekle(index As Integer, sname As String, sbaud As String)

        Dim sp As SerialPort = New SerialPort(sname)
        sp.BaudRate = sbaud

        Dim mThread As New Thread(Sub()

                                      ' The reader blocks in ReadLine. Any exception, such as the
                                      ' one raised when Durdur closes the port, ends the loop and
                                      ' the thread. A blank line is skipped, and a line that isn't
                                      ' a number is plotted as 0.
                                      Do

                                          Try


                                              Dim gelendata As String = sp.ReadLine()

                                              If String.IsNullOrEmpty(gelendata.Trim()) Then
                                                  Continue Do
                                              End If

                                              Dim gelensayi As Double
                                              Try
                                                  gelensayi = Convert.ToDouble(gelendata.Trim)
                                              Catch ex As Exception
                                                  gelensayi = 0
                                              End Try

                                              ' The dictionary and the list are read and changed on
                                              ' the UI thread only, where the chart and the table
                                              ' read them, and Invoke blocks this reader thread until
                                              ' that runs.
                                              plotter.Dispatcher.Invoke(Sub()
                                              Dim gds As SPortGrafik = Nothing
                                              If lstsportgrafik.TryGetValue(sp.PortName, gds) Then

                                                  ' Keeps the list near datasayisi points. With 1000,
                                                  ' a list of 1001 loses 2 points here, dropping to
                                                  ' 999, and the add brings it back to 1000. The next
                                                  ' value takes it to 1001 again, so the count
                                                  ' alternates between 1000 and 1001.
                                                  If gds.mylistdata.Count > datasayisi Then
                                                      For i As Integer = 0 To gds.mylistdata.Count - datasayisi
                                                          gds.mylistdata.RemoveAt(0)
                                                      Next
                                                  End If

                                                  gds.mylistdata.Add(New vDataType With {.Tarih = Now, .OrtamSicaklik = gelensayi})

                                                  ' The chart's data source wraps this same mylistdata
                                                  ' list. Re-setting the mapping makes the chart redraw.
                                                  gds.lstdata.SetXYMapping(New Func(Of vDataType, Double)(Function(p) dateAxis.ConvertToDouble(p.Tarih)), New Func(Of vDataType, Double)(Function(v) v.OrtamSicaklik))

                                              End If
                                              End Sub, DispatcherPriority.Background)
                                          Catch ex As Exception
                                              Exit Do
                                          End Try

                                      Loop While True

                                  End Sub)

        ' Opening the port before starting the thread means a port that can't open throws out of
        ' ekle. In that case no reader is started and nothing is added to the chart or the
        ' dictionary.
        sp.Open()
        mThread.Start()

        Dim t1 As New List(Of vDataType)
        Dim ds As EnumerableDataSource(Of vDataType) = New EnumerableDataSource(Of vDataType)(t1)


        plotter.AddLineGraph(ds, clr(index Mod clr.Count), 1, sp.PortName)

        vaxis.Content = sp.PortName

        ' ekle runs on the UI thread, so a reader's invoked update can't run until ekle returns.
        ' The entry added here is therefore already in place when the first value is handled.
        Dim sg As New SPortGrafik()
        sg.sport = sp
        sg.name = sp.PortName
        sg.lstdata = ds
        sg.mylistdata = t1

        lstsportgrafik.Add(sp.PortName, sg)

    End Sub


    Private Sub btnBaslat_Click(sender As Object, e As RoutedEventArgs) Handles btnBaslat.Click

        ' The button's caption holds the state: "Durdur" means the ports are running.
        If btnBaslat.Content = "Durdur" Then

            ' Entries stay in lstsportgrafik after stopping, so Tablo can still print the values
            ' gathered so far.
            For Each v As SPortGrafik In lstsportgrafik.Values
                v.sport.Close()
                v.sport.Dispose()
            Next

            btnBaslat.Content = "Başlat"

        Else


            ' Starting again drops the previous ports' entries and lines before the list is opened
            ' afresh.
            lstsportgrafik.Clear()

            Do
                For i As Integer = 0 To plotter.Children.Count - 1
                    If TypeOf plotter.Children(i) Is LineGraph Then
                        plotter.Children.RemoveAt(i)
                        Continue Do
                    End If
                Next
                Exit Do
            Loop


            datasayisi = txtdatasayisi.Text

            For i As Integer = 0 To lstboxserial.Items.Count - 1

                ' Each entry is selected in turn so that SelectedValue yields its text.
                lstboxserial.SelectedIndex = i


                Dim serial As String() = CStr(lstboxserial.SelectedValue).Split("_")

                ' A port that is busy, missing or listed twice is reported and skipped, so the
                ' ports opened before it stay tracked and Durdur closes them.
                Try
                    ekle(i, serial(0), serial(1))
                Catch ex As Exception
                    MsgBox("Port açılamadı : " & serial(0))
                End Try

            Next

            btnBaslat.Content = "Durdur"

        End If


    End Sub

    Private Sub btnTablo_Click(sender As Object, e As RoutedEventArgs) Handles btnTablo.Click

        Dim frm As New frmtabloserialdata

        ' Rows run from 0 to datasayisi inclusive, each holding one value per port in dictionary
        ' order, separated by spaces. When a port has fewer points than the row index, the catch
        ' leaves its value out of that row, so shorter columns shift left.
        For i As Integer = 0 To datasayisi
            For Each gj As SPortGrafik In lstsportgrafik.Values
                Try
                    frm.txtdata.Text &= gj.mylistdata(i).OrtamSicaklik & " "
                Catch ex As Exception

                End Try

            Next
            frm.txtdata.Text &= vbCrLf
        Next

        frm.Show()

    End Sub

    ''' <summary>
    ''' Closing the window stops the running ports as Durdur does, which ends their reader threads.
    ''' </summary>
    Private Sub frmCihazlar_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If btnBaslat.Content = "Durdur" Then btnBaslat_Click(Nothing, Nothing)
    End Sub
End Class
