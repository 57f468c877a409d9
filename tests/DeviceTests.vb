Imports System.Globalization
Imports System.Net.Sockets

Public Class DeviceTests

    ''' <summary>
    ''' The device stand-in, started once on a free loopback port.
    ''' </summary>
    Private Shared ReadOnly adres As String = CihazBaslat()

    Private Shared Function BosPort() As Integer
        Dim dinleyici As New TcpListener(IPAddress.Loopback, 0)
        dinleyici.Start()
        BosPort = CType(dinleyici.LocalEndpoint, IPEndPoint).Port
        dinleyici.Stop()
    End Function

    Private Shared Function CihazBaslat() As String
        Dim url = "http://127.0.0.1:" & BosPort()
        Dim t As New Thread(Sub() DeviceStandIn.Program.Main({url & "/", "Dolap"})) With {.IsBackground = True}
        t.Start()
        ' Polls up to 50 times, 100 ms apart (about five seconds), until a who request answers. A
        ' WebException means the listener is not up yet. The url is returned even if every try
        ' fails.
        For deneme = 1 To 50
            Try
                Oku(url & "/?who=")
                Exit For
            Catch ex As WebException
                Thread.Sleep(100)
            End Try
        Next
        Return url
    End Function

    Private Shared Function Oku(url As String) As String
        Using istemci As New WebClient With {.Encoding = Text.Encoding.UTF8}
            Return istemci.DownloadString(url)
        End Using
    End Function

    Private Const TamCevap As String = "<allinfo><Time>15/12/2026 13:45:30</Time><DeviceName>Dolap 1</DeviceName>" &
        "<Info>Seri:0042</Info><SetupDate>010126</SetupDate><Ssid>Ev</Ssid><SsidPass>parola</SsidPass>" &
        "<Local_Ip>127.0.0.1</Local_Ip><UserName>ali</UserName><UserPass>gizli</UserPass><phone1>111</phone1>" &
        "<phone2>222</phone2><osamax>30</osamax><osamin>10</osamin><bsamax>8</bsamax><bsamin>2</bsamin>" &
        "<namax>70</namax><namin>30</namin><UserServer>yok</UserServer><Buzdolabi_Sicaklik>4 C</Buzdolabi_Sicaklik>" &
        "<Ortam_Sicaklik>21 C</Ortam_Sicaklik><Ortam_Nem>45 %</Ortam_Nem></allinfo>"

    <Fact>
    Public Sub AllInfoDataGeldi_TamCevabiOkur()
        ' Runs under tr-TR, where the decimal separator is a comma, so the asserts show that
        ' parsing does not follow the current culture. Finally restores the culture for the other
        ' tests.
        Dim oncekiKultur = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("tr-TR")
        Try
            Dim device As New brarevo_device_01
            Dim cevaplar As New List(Of Boolean)
            AddHandler device.OnInfoResponse, Sub(s, e) cevaplar.Add(e.IsError)
            device.AllInfoDataGeldi(TamCevap)

            Dim d = device.DeviceInfo
            Assert.Equal(New Date(2026, 12, 15, 13, 45, 30), d.Tarih)
            Assert.Equal({"Dolap 1", "0042", "010126", "Ev", "parola", "127.0.0.1", "ali", "gizli", "111", "222"},
                         {d.DeviceName, d.DeviceSerial, d.SetupDate, d.Wifi, d.WifiPass, d.LocalIp, d.UserName, d.UserPass, d.Phone1, d.Phone2})
            Assert.Equal({30.0, 10, 8, 2, 70, 30}, {d.OrtamSicaklikAlarm.AlarmMax, d.OrtamSicaklikAlarm.AlarmMin,
                         d.BuzSicaklikAlarm.AlarmMax, d.BuzSicaklikAlarm.AlarmMin, d.NemAlarm.AlarmMax, d.NemAlarm.AlarmMin})
            Assert.Equal({4.0, 21, 45}, {d.BuzdolabiSicaklik, d.OrtamSicaklik, d.OrtamNem})
            Assert.Equal("STATUS" & vbNewLine & " Server : yok" & vbNewLine & " Ortam Sıcaklık : 21 C" & vbNewLine &
                         " Ortam Nem : 45 %" & vbNewLine & " Buzdolabı Sıcaklığı : 4 C" & vbNewLine, d.Status)
            ' StartedDate comes out ten days before the device time, at the same clock time, and
            ' EndedDate equals the device time.
            Assert.Equal(New Date(2026, 12, 5, 13, 45, 30), d.StartedDate)
            Assert.Equal(d.Tarih, d.EndedDate)
            ' Exactly one OnInfoResponse is raised, and it is not an error.
            Assert.Equal({False}, cevaplar)
        Finally
            Thread.CurrentThread.CurrentCulture = oncekiKultur
        End Try
    End Sub

    <Fact>
    Public Sub SetupDevice_AgdaYalnizDegisenAlanlariGonderir()
        Dim device As New brarevo_device_01
        device.SetConfig(brarevo_device_01.ConnectType.UseLocalNetwork, adres)
        device.AllInfoDataGeldi(Oku(adres & "/?allinfo="))
        ' Changed on the device after the read: an unchanged field that was sent would undo it.
        DeviceStandIn.Program.Settings("ssid") = "Komşu"

        Dim d = device.DeviceInfo
        ' Only DeviceName, Phone1 and BuzSicaklikAlarm.AlarmMin differ from what was read. Wifi
        ' keeps the value that was read, so if SetupDevice sent it anyway, "Komşu" would be
        ' overwritten and the Wifi assert would fail.
        Dim yeni As New DeviceInfo With {.Tarih = d.Tarih, .Wifi = d.Wifi, .WifiPass = d.WifiPass, .DeviceName = "Yeni Dolap",
            .LocalIp = d.LocalIp, .UserName = d.UserName, .UserPass = d.UserPass, .Phone1 = "05550000000", .Phone2 = d.Phone2,
            .DeviceSerial = d.DeviceSerial, .SetupDate = d.SetupDate}
        yeni.OrtamSicaklikAlarm.AlarmMax = d.OrtamSicaklikAlarm.AlarmMax
        yeni.OrtamSicaklikAlarm.AlarmMin = d.OrtamSicaklikAlarm.AlarmMin
        yeni.BuzSicaklikAlarm.AlarmMax = d.BuzSicaklikAlarm.AlarmMax
        yeni.BuzSicaklikAlarm.AlarmMin = -3
        yeni.NemAlarm.AlarmMax = d.NemAlarm.AlarmMax
        yeni.NemAlarm.AlarmMin = d.NemAlarm.AlarmMin
        Assert.True(device.SetupDevice(yeni))

        Dim sonra As New brarevo_device_01
        ' A separate object reads the device again, so the asserts see what the device stored, not
        ' what was kept in memory.
        sonra.AllInfoDataGeldi(Oku(adres & "/?allinfo="))
        Assert.Equal({"Yeni Dolap", "05550000000", "Komşu"}, {sonra.DeviceInfo.DeviceName, sonra.DeviceInfo.Phone1, sonra.DeviceInfo.Wifi})
        Assert.Equal(-3.0, sonra.DeviceInfo.BuzSicaklikAlarm.AlarmMin)
    End Sub

    <Fact>
    Public Sub SetupDevice_BaglantiYoksaFalse()
        ' Covers three ways to have no link: a local-network address on a free port where nothing
        ' listens, a serial port name that does not exist, and a device never given SetConfig.
        ' SetupDevice returns False for each and does not throw.
        Dim ag As New brarevo_device_01
        ag.SetConfig(brarevo_device_01.ConnectType.UseLocalNetwork, "http://127.0.0.1:" & BosPort())
        Assert.False(ag.SetupDevice(New DeviceInfo With {.DeviceName = "Dolap"}))

        Dim seri As New brarevo_device_01
        seri.SetConfig(brarevo_device_01.ConnectType.UseSerial, "YOKPORT_SETUP")
        Assert.False(seri.SetupDevice(New DeviceInfo With {.DeviceName = "Dolap"}))

        Assert.False(New brarevo_device_01().SetupDevice(New DeviceInfo With {.DeviceName = "Dolap"}))
    End Sub

    <Fact>
    Public Sub GetDeviceAllInfo_BaglantisizUcuncuCagridaHata()
        Dim device As New brarevo_device_01
        Dim cevaplar As New List(Of Boolean)
        AddHandler device.OnInfoResponse, Sub(s, e) cevaplar.Add(e.IsError)
        ' Without SetConfig, the first two calls raise nothing. The third raises one error
        ' response, after which Deneme is back to 0.
        device.GetDeviceAllInfo()
        device.GetDeviceAllInfo()
        Assert.Empty(cevaplar)
        device.GetDeviceAllInfo()
        Assert.Equal({True}, cevaplar)
        Assert.Equal(0, device.Deneme)
    End Sub

    <Fact>
    Public Sub GetDeviceData_FarkliYillarHata()
        Dim device As New brarevo_device_01
        device.SetConfig(brarevo_device_01.ConnectType.UseLocalNetwork, adres)
        ' The range crosses from 2025 into 2026, so it is rejected before any request.
        ' Assert.Throws requires the exact type Exception, not a subclass.
        Dim hata = Assert.Throws(Of Exception)(Sub() device.GetDeviceData(New Date(2025, 12, 30), New Date(2026, 1, 2), 30))
        Assert.Equal("Farklı yıl olamaz", hata.Message)
    End Sub

    <Fact>
    Public Sub GetSeriPortDevice_OlmayanPortKapaliTekKayit()
        ' Instances are keyed by the "port:baud" string. The same key returns the same object, the
        ' baud part sets BaudRate, and a port that does not exist is left closed but still
        ' registered in SerialDevices.
        Dim ilk = SeriPortDevice.GetSeriPortDevice("YOKPORT:9600")
        Dim ikinci = SeriPortDevice.GetSeriPortDevice("YOKPORT:9600")
        Assert.Same(ilk, ikinci)
        Assert.False(ikinci.sp.IsOpen)
        Assert.False(ikinci.isseriportopen)
        Assert.Equal(9600, ikinci.sp.BaudRate)
        Assert.True(SeriPortDevice.SerialDevices.ContainsKey("YOKPORT:9600"))
    End Sub

End Class
