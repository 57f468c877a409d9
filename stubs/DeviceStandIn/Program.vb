' Stand-in for a refrigerator monitor (and for a number display), which is hardware and is not
' rebuilt. It answers on HTTP the requests that BrabeZo sends, from its own settings and from
' readings that it makes from the time of day.
' Start: DeviceStandIn.exe [prefix] [name], by default http://+:8080/ and "Cihaz".
Imports System.Globalization
Imports System.Net
Imports System.Text

Public Module Program

    ''' <summary>
    ''' The settings, under the keys of the setup lines. "s" is not kept here: it moves the clock.
    ''' </summary>
    Public ReadOnly Settings As New Dictionary(Of String, String) From {
        {"ssid", "Ev"}, {"ssidpass", "12345678"}, {"setupdate", "010126"}, {"deviceserial", "0001"},
        {"devicename", "Cihaz"}, {"localip", "127.0.0.1"}, {"username", "kullanici"}, {"userpass", "sifre"},
        {"phone1", ""}, {"phone2", ""}, {"osamax", "30"}, {"osamin", "10"}, {"bsamax", "8"},
        {"bsamin", "2"}, {"namax", "70"}, {"namin", "30"}, {"userserver", "yok"}}

    ''' <summary>
    ''' How far the device's clock is from this machine's; a "s=yyMMddHHmmss" line sets it.
    ''' </summary>
    Public ClockOffset As TimeSpan = TimeSpan.Zero

    Sub Main(args As String())
        Dim prefix = If(args.Length > 0, args(0), "http://+:8080/")
        If args.Length > 1 Then Settings("devicename") = args(1)
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("Dinleniyor: " & prefix)
        Do
            Dim context = listener.GetContext()
            Dim body As Byte()
            Try
                body = Answer(context.Request.Url.Query)
            Catch ex As Exception
                context.Response.StatusCode = 400
                body = Encoding.UTF8.GetBytes(ex.Message)
            End Try
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub

    Function Answer(query As String) As Byte()
        Dim istek = Uri.UnescapeDataString(query.TrimStart("?"c))
        Dim ayrac = istek.IndexOf("="c)
        Dim key = If(ayrac = -1, istek, istek.Substring(0, ayrac))
        Dim value = If(ayrac = -1, "", istek.Substring(ayrac + 1))
        Select Case key
            Case "who", "info"
                Return Encoding.UTF8.GetBytes(Settings("devicename"))
            Case "allinfo"
                Return Encoding.UTF8.GetBytes(AllInfo())
            Case "dataoku"
                Return DataOku(value)
            Case "msg"
                Console.WriteLine("Numara: " & value)
            Case "s"
                ClockOffset = Date.ParseExact(value, "yyMMddHHmmss", CultureInfo.InvariantCulture) - Now
            Case Else
                If Not Settings.ContainsKey(key) Then Throw New ArgumentException("Bilinmeyen istek: " & key)
                Settings(key) = value
        End Select
        Return Encoding.UTF8.GetBytes("OK")
    End Function

    Function AllInfo() As String
        Dim zaman = Now + ClockOffset
        Dim okuma = Reading(zaman)
        Dim sb As New StringBuilder("<allinfo>")
        Dim tag = Sub(name As String, text As String) sb.Append("<" & name & ">" & text & "</" & name & ">")
        tag("Time", zaman.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
        tag("DeviceName", Settings("devicename"))
        tag("Info", "Seri:" & Settings("deviceserial"))
        tag("SetupDate", Settings("setupdate"))
        tag("Ssid", Settings("ssid"))
        tag("SsidPass", Settings("ssidpass"))
        tag("Local_Ip", Settings("localip"))
        tag("UserName", Settings("username"))
        tag("UserPass", Settings("userpass"))
        For Each name In {"phone1", "phone2", "osamax", "osamin", "bsamax", "bsamin", "namax", "namin"}
            tag(name, Settings(name))
        Next
        tag("UserServer", Settings("userserver"))
        tag("Buzdolabi_Sicaklik", okuma(0) & " C")
        tag("Ortam_Sicaklik", okuma(1) & " C")
        tag("Ortam_Nem", okuma(2) & " %")
        Return sb.Append("</allinfo>").ToString()
    End Function

    ''' <summary>
    ''' yy MM first-day last-day minutes, then two more digits: for each day, a dt, data and table
    ''' block, three raw bytes a sample (fridge, room, humidity) every given number of minutes.
    ''' </summary>
    Function DataOku(value As String) As Byte()
        Dim yil = 2000 + CInt(value.Substring(0, 2))
        Dim ay = CInt(value.Substring(2, 2))
        Dim dakika = CInt(value.Substring(8, 2))
        Dim cevap As New List(Of Byte)
        Dim ekle = Sub(text As String) cevap.AddRange(Encoding.ASCII.GetBytes(text))
        For gun = CInt(value.Substring(4, 2)) To CInt(value.Substring(6, 2))
            ekle("<dt>" & (yil - 2000).ToString("00") & "." & ay.ToString("00") & "." & gun.ToString("00") & "</dt><data>")
            Dim gunbasi As New Date(yil, ay, gun)
            For m = 0 To 1439 Step dakika
                For Each deger In Reading(gunbasi.AddMinutes(m))
                    cevap.Add(CByte(deger And &HFF))
                Next
            Next
            ekle("</data><table>buz,ortam,nem</table>")
        Next
        Return cevap.ToArray()
    End Function

    ''' <summary>
    ''' The readings at a time: fridge and room temperature and humidity, rising and falling over
    ''' the day.
    ''' </summary>
    Function Reading(zaman As Date) As Integer()
        Dim aci = zaman.TimeOfDay.TotalMinutes / 1440 * 2 * Math.PI
        Return {CInt(4 + 3 * Math.Sin(aci)), CInt(21 + 3 * Math.Sin(aci)), CInt(45 + 10 * Math.Cos(aci))}
    End Function

End Module
