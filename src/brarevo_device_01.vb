' Talks to a measuring device over a serial port or over plain HTTP requests on the local network,
' chosen by SetConfig, and turns its tagged text replies into a DeviceInfo snapshot and lists of
' timed readings. GetDeviceAllInfo sends an allinfo request and repeats it, through AllInfoGeldi
' or its own network thread, while the reply lacks the enclosing allinfo tags. It hands a complete
' reply to AllInfoDataGeldi, which fills DeviceInfo and raises OnInfoResponse. GetDeviceData asks
' for stored readings one calendar month at a time and raises OnDataResponse with a single list
' that grows across replies. SetupDevice compares an edited DeviceInfo with the last loaded one
' and sends only the changed fields, so DeviceInfo should be loaded first; on the network path
' most events are raised through the application dispatcher.
Imports System.Net
Imports System.IO
Partial Public Class brarevo_device_01
    ''' <summary>
    ''' Last device state filled by AllInfoDataGeldi; SetupDevice compares an edited copy against it
    ''' to decide which fields to send.
    ''' </summary>
    Public DeviceInfo As New DeviceInfo
    ''' <summary>
    ''' SetConfig acts only on UseSerial and UseLocalNetwork, so passing UseAccount leaves the
    ''' previous link setting in place.
    ''' </summary>
    Public Enum ConnectType
        UseSerial = 1
        UseLocalNetwork = 2
        UseAccount = 3
    End Enum
    ''' <summary>
    ''' The constructor overwrites this default with 0, which matches no member, so none of the
    ''' serial or network branches in GetDeviceAllInfo, GetDeviceData or SetupDevice runs until
    ''' SetConfig picks a link.
    ''' </summary>
    Public IsUseConnect As ConnectType = ConnectType.UseSerial
    ''' <summary>
    ''' Port name passed to SeriPortDevice.GetSeriPortDevice on every serial call; set by SetConfig.
    ''' </summary>
    Public SerialName As String
    ''' <summary>
    ''' Payload of OnInfoResponse; IsError is True when the retry limit is reached or the network
    ''' request throws.
    ''' </summary>
    Public Class ResponseReturn
        Public IsError As Boolean
        Public LastConn As Date
    End Class
    ''' <summary>
    ''' Payload of OnDataResponse; ListData holds the readings gathered so far, and IsError marks a
    ''' reply with no dt values or a failed request.
    ''' </summary>
    Public Class ResponseListReturn(Of t)
        Public IsError As Boolean
        Public LastConn As Date
        Public ListData As List(Of t)
    End Class
    ''' <summary>
    ''' Counts allinfo requests in the current attempt; GetDeviceAllInfo raises an error once it
    ''' passes 2, and each complete reply resets it to 0.
    ''' </summary>
    Public Deneme As Integer = 0

#Region "DataTransfer Start"
    Public SerialBaud As String
    ''' <summary>
    ''' Base address for network requests; query strings such as /?allinfo= are appended to it
    ''' directly.
    ''' </summary>
    Public urlhost As String = ""
    ''' <summary>
    ''' Starts with no link chosen, so SetConfig must be called before any request is sent.
    ''' </summary>
    Public Sub New()

        IsUseConnect = 0
        SerialName = ""
        urlhost = ""
    End Sub
    ''' <summary>
    ''' Stores the target for one link kind and switches to it; the other link's stored host is kept
    ''' as it was.
    ''' </summary>
    Public Sub SetConfig(contype As ConnectType, host As String)
        If contype = ConnectType.UseSerial Then
            IsUseConnect = ConnectType.UseSerial
            SerialName = host
        ElseIf contype = ConnectType.UseLocalNetwork Then
            IsUseConnect = ConnectType.UseLocalNetwork
            urlhost = host
        End If
    End Sub
    ''' <summary>
    ''' Raised when an allinfo attempt ends, with IsError False after a parsed reply and True on
    ''' failure.
    ''' </summary>
    Public Event OnInfoResponse(sender As Object, e As ResponseReturn)
    ''' <summary>
    ''' Fills DeviceInfo from a complete allinfo reply by taking the first match between each pair
    ''' of tags, then raises OnInfoResponse.
    ''' </summary>
    Public Sub AllInfoDataGeldi(datastr As String)
        ' A tag that is missing or fails to convert only skips its own statement, so that field
        ' keeps its earlier value and the success event is still raised with IsError False.
        On Error Resume Next
        ' Slashes become dots before Convert.ToDateTime, so the date text is read with the current
        ' culture's date format.
        DeviceInfo.Tarih = Convert.ToDateTime(GetStringsTwoReferance(datastr, "<Time>", "</Time>")(0).Replace("/", "."))
        DeviceInfo.DeviceName = GetStringsTwoReferance(datastr, "<DeviceName>", "</DeviceName>")(0)
        ' Keeps the piece after the first colon of the Info value, up to any second colon; with no
        ' colon the index fails and DeviceSerial keeps its old value.
        DeviceInfo.DeviceSerial = GetStringsTwoReferance(datastr, "<Info>", "</Info>")(0).Split(":")(1)
        DeviceInfo.SetupDate = GetStringsTwoReferance(datastr, "<SetupDate>", "</SetupDate>")(0)
        DeviceInfo.Wifi = GetStringsTwoReferance(datastr, "<Ssid>", "</Ssid>")(0)
        DeviceInfo.WifiPass = GetStringsTwoReferance(datastr, "<SsidPass>", "</SsidPass>")(0)
        DeviceInfo.LocalIp = GetStringsTwoReferance(datastr, "<Local_Ip>", "</Local_Ip>")(0)
        DeviceInfo.UserName = GetStringsTwoReferance(datastr, "<UserName>", "</UserName>")(0)
        DeviceInfo.UserPass = GetStringsTwoReferance(datastr, "<UserPass>", "</UserPass>")(0)
        DeviceInfo.Phone1 = GetStringsTwoReferance(datastr, "<phone1>", "</phone1>")(0)
        DeviceInfo.Phone2 = GetStringsTwoReferance(datastr, "<phone2>", "</phone2>")(0)
        DeviceInfo.OrtamSicaklikAlarm.AlarmMax = GetStringsTwoReferance(datastr, "<osamax>", "</osamax>")(0)
        DeviceInfo.OrtamSicaklikAlarm.AlarmMin = GetStringsTwoReferance(datastr, "<osamin>", "</osamin>")(0)
        DeviceInfo.BuzSicaklikAlarm.AlarmMax = GetStringsTwoReferance(datastr, "<bsamax>", "</bsamax>")(0)
        DeviceInfo.BuzSicaklikAlarm.AlarmMin = GetStringsTwoReferance(datastr, "<bsamin>", "</bsamin>")(0)
        DeviceInfo.NemAlarm.AlarmMax = GetStringsTwoReferance(datastr, "<namax>", "</namax>")(0)
        DeviceInfo.NemAlarm.AlarmMin = GetStringsTwoReferance(datastr, "<namin>", "</namin>")(0)

        ' Status is started anew, so it holds only this reply's block.
        DeviceInfo.Status = "STATUS" & vbNewLine & " Server : " & GetStringsTwoReferance(datastr, "<UserServer>", "</UserServer>")(0) & vbNewLine
        ' Only the text before the first space is kept for the numeric fields, while the full
        ' values go into Status below; OrtamNem also loses its percent sign.
        DeviceInfo.BuzdolabiSicaklik = GetStringsTwoReferance(datastr, "<Buzdolabi_Sicaklik>", "</Buzdolabi_Sicaklik>")(0).Split(" ")(0)
        DeviceInfo.OrtamSicaklik = GetStringsTwoReferance(datastr, "<Ortam_Sicaklik>", "</Ortam_Sicaklik>")(0).Split(" ")(0)
        DeviceInfo.OrtamNem = GetStringsTwoReferance(datastr, "<Ortam_Nem>", "</Ortam_Nem>")(0).Split(" ")(0).Replace("%", "")
        DeviceInfo.Status += " Ortam Sıcaklık : " & GetStringsTwoReferance(datastr, "<Ortam_Sicaklik>", "</Ortam_Sicaklik>")(0) & vbNewLine
        DeviceInfo.Status += " Ortam Nem : " & GetStringsTwoReferance(datastr, "<Ortam_Nem>", "</Ortam_Nem>")(0) & vbNewLine
        DeviceInfo.Status += " Buzdolabı Sıcaklığı : " & GetStringsTwoReferance(datastr, "<Buzdolabi_Sicaklik>", "</Buzdolabi_Sicaklik>")(0) & vbNewLine

        ' The default data range ends at the device clock and starts ten days earlier, e.g. a
        ' Tarih of 15.03 gives StartedDate 05.03 and EndedDate 15.03.
        DeviceInfo.StartedDate = DeviceInfo.Tarih.AddDays(-10)
        DeviceInfo.EndedDate = DeviceInfo.Tarih

        RaiseEvent OnInfoResponse(Nothing, New ResponseReturn With {.IsError = False})
    End Sub
    ''' <summary>
    ''' Asks the device for its allinfo block. Each call counts one try: the first call sets Deneme
    ''' to 1, a reply without both allinfo tags calls again (2), and if that reply is also
    ''' incomplete the third call raises the error event and resets the counter, so at most two
    ''' requests go out per attempt.
    ''' </summary>
    Public Sub GetDeviceAllInfo()
        Deneme += 1
        If Deneme > 2 Then
            RaiseEvent OnInfoResponse(Nothing, New ResponseReturn With {.IsError = True})
            Deneme = 0
            Exit Sub
        End If
        If IsUseConnect = ConnectType.UseSerial Then
            Dim spmes = SeriPortDevice.GetSeriPortDevice(SerialName)
            ' When the port is closed nothing is sent and no event is raised.
            If spmes.sp.IsOpen Then
                ' Blocks the calling thread for 200 ms before writing; the reply is handled by
                ' AllInfoGeldi.
                Threading.Thread.Sleep(200)
                spmes.WriteLine("allinfo", AddressOf AllInfoGeldi)
            End If
        ElseIf IsUseConnect = ConnectType.UseLocalNetwork Then
            ' The HTTP request runs on its own thread so the caller is not blocked; an empty
            ' urlhost ends that thread without any event.
            Dim t As New Threading.Thread(Sub()
                                              Try
                                                  If Not String.IsNullOrEmpty(urlhost) Then
                                                      Dim request As WebRequest = WebRequest.Create(urlhost + "/?allinfo=")
                                                      ' Eight seconds; a timeout throws and is handled by
                                                      ' the Catch block, which raises the error event.
                                                      request.Timeout = 8000
                                                      Dim reader As StreamReader = _
                New StreamReader(request.GetResponse().GetResponseStream())
                                                      Dim data = reader.ReadToEnd()
                                                      reader.Close()
                                                      ' An empty body ends the thread with no event and no
                                                      ' retry.
                                                      If Not String.IsNullOrEmpty(data) Then
                                                          ' A reply counts as complete only when it holds both
                                                          ' the opening and the closing allinfo tag; otherwise
                                                          ' the request is repeated.
                                                          Dim alldatagelirse = data.IndexOf("<allinfo>")
                                                          If alldatagelirse = -1 Then
                                                              ' The retry is called from this worker thread and
                                                              ' starts yet another thread for its request.
                                                              GetDeviceAllInfo()
                                                              Exit Sub
                                                          End If
                                                          alldatagelirse = data.IndexOf("</allinfo>")
                                                          If alldatagelirse = -1 Then
                                                              GetDeviceAllInfo()
                                                              Exit Sub
                                                          End If
                                                          ' Reset before parsing so the next GetDeviceAllInfo
                                                          ' starts a fresh count.
                                                          Deneme = 0
                                                          ' Parsing and the success event run on the UI
                                                          ' dispatcher, and so does the failure event in the
                                                          ' Catch block, whose handlers may close a window.
                                                          My.Application.Dispatcher.Invoke(Sub() AllInfoDataGeldi(data))
                                                      End If
                                                  End If
                                              Catch ex As Exception
                                                  My.Application.Dispatcher.Invoke(Sub() RaiseEvent OnInfoResponse(Nothing, New ResponseReturn With {.IsError = True}))
                                              End Try
                                          End Sub)
            t.Start()
        End If
    End Sub
    ''' <summary>
    ''' Maps each character to one byte by its code, reversing ConvertBytetoString for codes 0 to
    ''' 255; a higher code makes Convert.ToByte throw OverflowException. The array grows by one slot
    ''' per character, and an empty string returns Nothing rather than an empty array, so a caller
    ''' reading Length on the result throws.
    ''' </summary>
    Private Function ConvertStringtoByte(str As String) As Byte()
        Dim dt As Byte() = Nothing
        For i = 0 To str.Length - 1
            ReDim Preserve dt(i)
            dt(i) = Convert.ToByte(str(i))
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Turns each byte into the character with the same code, so raw reply bytes pass into a string
    ''' without any text decoding and come back unchanged through ConvertStringtoByte.
    ''' </summary>
    Private Function ConvertBytetoString(dt As Byte()) As String
        Dim bas = ""
        For i = 0 To dt.Length - 1
            bas &= Convert.ToChar(dt(i))
        Next
        Return bas
    End Function
    ''' <summary>
    ''' Two-digit form for command fields: 7 gives "07", 12 gives "12", and 100 or more comes back
    ''' with all its digits.
    ''' </summary>
    Function GetBasStr(i As Integer) As String
        If i < 10 Then
            Return "0" & i.ToString
        Else
            Return i
        End If
    End Function
    ''' <summary>
    ''' Raised with the shared reading list; one GetDeviceData call can raise it several times, once
    ''' per monthly reply and once more for the reply that holds bitdate's day.
    ''' </summary>
    Public Event OnDataResponse(sender As Object, e As ResponseListReturn(Of vDataType))
    ''' <summary>
    ''' Reads stored readings from basdate to bitdate, which must fall in the same year, with one
    ''' request per calendar month. The first month starts at basdate.Day, later months at day 1,
    ''' each runs to its last day, and the final month stops at bitdate.Day; for a single month the
    ''' range is basdate.Day to bitdate.Day. dk is used only by the serial command.
    ''' </summary>
    Public Sub GetDeviceData(basdate As Date, bitdate As Date, dk As Integer)

        If basdate.Year <> bitdate.Year Then
            Throw New Exception("Farklı yıl olamaz")
        End If
        If IsUseConnect = ConnectType.UseSerial Then
            Dim spmes = SeriPortDevice.GetSeriPortDevice(SerialName)
            If spmes.sp.IsOpen Then
                Dim oncekidata As New List(Of vDataType)
                ' Counts the months after the first one; the loop then visits months from
                ' basdate.Month upward.
                Dim lastmonth = Math.Abs(basdate.Month - bitdate.Month)
                oncekidata.Clear()

                For monthI = 0 To lastmonth
                    ' monthI + basdate.Month is the month handled in this pass.
                    Dim monthDay As Integer = DateTime.DaysInMonth(basdate.Year, monthI + basdate.Month)
                    Dim songun As Integer = bitdate.Day
                    Dim ilkgun As Integer = basdate.Day
                    If monthI = 0 Then
                        ilkgun = basdate.Day
                        songun = monthDay
                    Else
                        ilkgun = 1
                        songun = monthDay
                    End If
                    If monthI = lastmonth Then
                        songun = bitdate.Day
                    End If
                    ' Command digits are the two-digit year, the month, the first day, the last
                    ' day, dk and 01. For basdate 28.03.2024, bitdate 02.04.2024 and dk 30, the
                    ' first month gives 240328313001 and the second 240401023001.
                    Dim datapw = basdate.Year.ToString.Substring(2) & GetBasStr(monthI + basdate.Month) & GetBasStr(ilkgun) & GetBasStr(songun) & GetBasStr(dk) & "01"
                    ' CDbl turns the digits into a number before they are joined, so a leading
                    ' zero, such as a year of 05, is not sent. Each month's reply is parsed by
                    ' this callback, and every callback adds to the same oncekidata list.
                    spmes.WriteLine("dataoku=" & CDbl(datapw), Sub(os, es)
                                                                   Dim data = es.ResponseData
                                                                   ' The dt, data and table values are matched by
                                                                   ' position: entry i of each describes the same day.
                                                                   Dim taris = GetStringsTwoReferance(data, "<dt>", "</dt>")
                                                                   Dim datas = GetStringsTwoReferance(data, "<data>", "</data>")
                                                                   Dim counts = GetStringsTwoReferance(data, "<table>", "</table>")
                                                                   If taris.Count > 0 Then
                                                                       For i As Integer = 0 To taris.Count - 1
                                                                           Dim starttime As Date
                                                                           Try
                                                                               Dim tarihstr As String = taris(i)
                                                                               ' Dates come as yy.mm.dd and are read as 2000 plus
                                                                               ' yy at midnight, e.g. 24.03.28 becomes 28.03.2024
                                                                               ' 00:00.
                                                                               starttime = New Date(CInt(tarihstr.Split(".")(0)) + 2000, CInt(tarihstr.Split(".")(1)), CInt(tarihstr.Split(".")(2)), 0, 0, 0)
                                                                               ' Each character of the data value stands for one
                                                                               ' raw byte.
                                                                               Dim norbyte = ConvertStringtoByte(datas(i))

                                                                               If norbyte.Length < 1 Then Continue For

                                                                               ' Bytes per sample equal the number of
                                                                               ' comma-separated entries in that day's table; the
                                                                               ' sample count is the Double quotient rounded to the
                                                                               ' nearest integer when stored, e.g. 145 bytes over 3
                                                                               ' give 48.
                                                                               Dim ornekbyte = counts(i).Split(",").Count
                                                                               Dim gunlukornek As Integer = norbyte.Length / ornekbyte

                                                                               ' Samples are spread evenly over the 1440 minutes of
                                                                               ' the day from midnight. For example, 144 bytes with
                                                                               ' a three-entry table give 48 samples, 30 minutes
                                                                               ' apart. This runs before the gunlukornek > 0 check, so
                                                                               ' with zero samples CInt of the infinite quotient
                                                                               ' throws and the Catch block handles that day.
                                                                               Dim ornekaraligi = CInt(1440 / gunlukornek)
                                                                               Dim orneksira = 0
                                                                               If gunlukornek > 0 Then
                                                                                   ' Advances one sample at a time and stops once fewer
                                                                                   ' than ornekbyte bytes remain; each sample takes its
                                                                                   ' first three bytes as BuzSicaklik, OrtamSicaklik
                                                                                   ' and OrtamNem, in that order.
                                                                                   For adet = 0 To norbyte.Length - ornekbyte Step ornekbyte
                                                                                       Dim dtper As New vDataType
                                                                                       dtper.Tarih = starttime.AddMinutes(orneksira * ornekaraligi)
                                                                                       dtper.BuzSicaklik = norbyte(adet)
                                                                                       dtper.OrtamSicaklik = norbyte(adet + 1)
                                                                                       dtper.OrtamNem = norbyte(adet + 2)
                                                                                       ' Both temperature bytes are read as signed: values
                                                                                       ' above 127 wrap to negatives, e.g. 250 becomes -6,
                                                                                       ' and a result below -120, such as 130 becoming
                                                                                       ' -126, is set to 0. OrtamNem is left unsigned.
                                                                                       With dtper
                                                                                           If .BuzSicaklik > 127 Then .BuzSicaklik = .BuzSicaklik - 256
                                                                                           If .OrtamSicaklik > 127 Then .OrtamSicaklik = .OrtamSicaklik - 256
                                                                                           If .BuzSicaklik < -120 Then .BuzSicaklik = 0
                                                                                           If .OrtamSicaklik < -120 Then .OrtamSicaklik = 0

                                                                                       End With
                                                                                       ' Readings are appended in reply order across all
                                                                                       ' days and months.
                                                                                       oncekidata.Add(dtper)
                                                                                       orneksira += 1
                                                                                   Next
                                                                               End If
                                                                               ' Dates are compared as short-date strings; when
                                                                               ' this day is bitdate the list is raised at once,
                                                                               ' and it is raised again after the loop.
                                                                               If bitdate.ToShortDateString = starttime.ToShortDateString Then
                                                                                   RaiseEvent OnDataResponse(Nothing, New ResponseListReturn(Of vDataType) With {.ListData = oncekidata})
                                                                               End If
                                                                           Catch ex As Exception
                                                                               ' A day that fails to parse is skipped, except that
                                                                               ' when its date is bitdate the list so far is raised
                                                                               ' and the whole callback ends, skipping the raise
                                                                               ' after the loop. If even its date cannot be read,
                                                                               ' the day is dropped without an event.
                                                                               Try
                                                                                   Dim tarihstr As String = taris(i)
                                                                                   Dim hataTarih = New Date(CInt(tarihstr.Split(".")(0)) + 2000, CInt(tarihstr.Split(".")(1)), CInt(tarihstr.Split(".")(2)), 0, 0, 0)
                                                                                   If bitdate.ToShortDateString = hataTarih.ToShortDateString Then
                                                                                       RaiseEvent OnDataResponse(Nothing, New ResponseListReturn(Of vDataType) With {.ListData = oncekidata})
                                                                                       Exit Sub

                                                                                   End If
                                                                               Catch ex2 As Exception
                                                                               End Try

                                                                           End Try
                                                                       Next
                                                                       ' Raised after each reply with every reading
                                                                       ' gathered so far by any month's callback.
                                                                       RaiseEvent OnDataResponse(Nothing, New ResponseListReturn(Of vDataType) With {.ListData = oncekidata})

                                                                   Else
                                                                       ' A reply with no dt values counts as an error but
                                                                       ' still carries the readings already gathered.
                                                                       RaiseEvent OnDataResponse(Nothing, New ResponseListReturn(Of vDataType) With {.IsError = True, .ListData = oncekidata})
                                                                   End If
                                                               End Sub)
                Next



            End If
        ElseIf IsUseConnect = ConnectType.UseLocalNetwork Then
            ' The network path reads all months one after another on a single new thread, so each
            ' request waits for the previous one to finish.
            Dim task = New Threading.Thread(Sub()

                                                Dim oncekidata As New List(Of vDataType)
                                                oncekidata.Clear()
                                                If basdate.Year <> bitdate.Year Then
                                                    Throw New Exception("Farklı yıl olamaz")
                                                End If
                                                Dim lastmonth = Math.Abs(basdate.Month - bitdate.Month)
                                                For monthI = 0 To lastmonth
                                                    Dim monthDay As Integer = DateTime.DaysInMonth(basdate.Year, monthI + basdate.Month)
                                                    Dim songun As Integer = bitdate.Day
                                                    Dim ilkgun As Integer = basdate.Day
                                                    If monthI = 0 Then
                                                        ilkgun = basdate.Day
                                                        songun = monthDay
                                                    Else
                                                        ilkgun = 1
                                                        songun = monthDay
                                                    End If
                                                    If monthI = lastmonth Then
                                                        songun = bitdate.Day
                                                    End If
                                                    ' The same digits as the serial command up to the
                                                    ' last day, then the fixed 3003 in place of dk and
                                                    ' 01, sent as text so leading zeros stay; 28.03.2024
                                                    ' to 31.03.2024 gives 240328313003.
                                                    Dim datapw = basdate.Year.ToString.Substring(2) & GetBasStr(monthI + basdate.Month) & GetBasStr(ilkgun) & GetBasStr(songun) & "3003"
                                                    Dim request As WebRequest = WebRequest.Create(urlhost + "/?dataoku=" & datapw)
                                                    ' Twenty seconds per monthly request.
                                                    request.Timeout = 20000
                                                    Dim mstr As New MemoryStream
                                                    ' A device that does not answer in time ends the
                                                    ' read with an error reply.
                                                    Try
                                                        Using cevap = request.GetResponse()
                                                            cevap.GetResponseStream().CopyTo(mstr)
                                                        End Using
                                                    Catch ex As Exception
                                                        My.Application.Dispatcher.Invoke(Sub()
                                                                                             RaiseEvent OnDataResponse(Nothing, New ResponseListReturn(Of vDataType) With {.IsError = True, .ListData = oncekidata})
                                                                                         End Sub)
                                                        ' Exit Sub ends the whole thread, so no later month
                                                        ' is requested after a failed one.
                                                        Exit Sub
                                                    End Try
                                                    ' Bytes map to characters one to one, so
                                                    ' ConvertStringtoByte later recovers the sample
                                                    ' bytes exactly.
                                                    Dim data As String = ConvertBytetoString(mstr.ToArray)
                                                    ' Unlike the serial path, an empty reply or one
                                                    ' without dt values raises no event for that month.
                                                    If Not String.IsNullOrEmpty(data) Then
                                                        Dim taris = GetStringsTwoReferance(data, "<dt>", "</dt>")
                                                        Dim datas = GetStringsTwoReferance(data, "<data>", "</data>")
                                                        Dim counts = GetStringsTwoReferance(data, "<table>", "</table>")
                                                        If taris.Count > 0 Then
                                                            For i As Integer = 0 To taris.Count - 1
                                                                Dim starttime As Date

                                                                Try
                                                                    Dim tarihstr As String = taris(i)
                                                                    starttime = New Date(CInt(tarihstr.Split(".")(0)) + 2000, CInt(tarihstr.Split(".")(1)), CInt(tarihstr.Split(".")(2)), 0, 0, 0)
                                                                    Dim norbyte = ConvertStringtoByte(datas(i))

                                                                    If norbyte.Length < 1 Then Continue For

                                                                    Dim ornekbyte = counts(i).Split(",").Count
                                                                    Dim gunlukornek As Integer = norbyte.Length / ornekbyte

                                                                    Dim ornekaraligi = CInt(1440 / gunlukornek)
                                                                    Dim orneksira = 0
                                                                    If gunlukornek > 0 Then
                                                                        For adet = 0 To norbyte.Length - ornekbyte Step ornekbyte
                                                                            Dim dtper As New vDataType
                                                                            dtper.Tarih = starttime.AddMinutes(orneksira * ornekaraligi)
                                                                            dtper.BuzSicaklik = norbyte(adet)
                                                                            dtper.OrtamSicaklik = norbyte(adet + 1)
                                                                            dtper.OrtamNem = norbyte(adet + 2)
                                                                            With dtper
                                                                                If .BuzSicaklik > 127 Then .BuzSicaklik = .BuzSicaklik - 256
                                                                                If .OrtamSicaklik > 127 Then .OrtamSicaklik = .OrtamSicaklik - 256
                                                                                If .BuzSicaklik < -120 Then .BuzSicaklik = 0
                                                                                If .OrtamSicaklik < -120 Then .OrtamSicaklik = 0
                                                                            End With
                                                                            oncekidata.Add(dtper)
                                                                            orneksira += 1
                                                                        Next
                                                                    End If
                                                                    ' Raised through the dispatcher so handlers run on
                                                                    ' the UI thread, as with every event in this network
                                                                    ' branch.
                                                                    If bitdate.ToShortDateString = starttime.ToShortDateString Then
                                                                        My.Application.Dispatcher.Invoke(Sub()
                                                                                                             RaiseEvent OnDataResponse(Nothing, New ResponseListReturn(Of vDataType) With {.ListData = oncekidata})
                                                                                                         End Sub)
                                                                    End If
                                                                Catch ex As Exception
                                                                    Try
                                                                        Dim tarihstr As String = taris(i)
                                                                        Dim hataTarih = New Date(CInt(tarihstr.Split(".")(0)) + 2000, CInt(tarihstr.Split(".")(1)), CInt(tarihstr.Split(".")(2)), 0, 0, 0)
                                                                        If bitdate.ToShortDateString = hataTarih.ToShortDateString Then
                                                                            My.Application.Dispatcher.Invoke(Sub()
                                                                                                                 RaiseEvent OnDataResponse(Nothing, New ResponseListReturn(Of vDataType) With {.ListData = oncekidata})
                                                                                                             End Sub)
                                                                            ' Ends the thread, so any later months are not read.
                                                                            Exit Sub

                                                                        End If
                                                                    Catch ex2 As Exception
                                                                    End Try

                                                                End Try
                                                            Next
                                                            ' Raised after each month's reply with the list
                                                            ' accumulated so far.
                                                            My.Application.Dispatcher.Invoke(Sub()
                                                                                                 RaiseEvent OnDataResponse(Nothing, New ResponseListReturn(Of vDataType) With {.ListData = oncekidata})
                                                                                             End Sub)
                                                        End If
                                                    End If
                                                Next
                                            End Sub)
            task.Start()
        End If
    End Sub

    ''' <summary>
    ''' This writes one key=value line per changed field. It returns True only when the link is set
    ''' (on a serial link, its port open) and spsetupdata sends every line.
    ''' </summary>
    Public Function SetupDevice(devinfo As DeviceInfo) As Boolean
        ' Only the two link kinds handled here go on; after the constructor's 0, or with
        ' UseAccount, the result is False.
        If IsUseConnect = ConnectType.UseSerial Or IsUseConnect = ConnectType.UseLocalNetwork Then
            ' OrElse skips the serial port lookup on the network path.
            If IsUseConnect = ConnectType.UseLocalNetwork OrElse SeriPortDevice.GetSeriPortDevice(SerialName).sp.IsOpen Then
                Dim stringdata As String = ""
                ' The clock is compared to the second through formatted strings; a change sends s=
                ' followed by yyMMddHHmmss, e.g. 05.03.2024 09:07:03 gives s=240305090703.
                If devinfo.Tarih.ToShortDateString & " " & devinfo.Tarih.ToLongTimeString <> DeviceInfo.Tarih.ToShortDateString & " " & DeviceInfo.Tarih.ToLongTimeString Then
                    stringdata &= "s=" & GetBasStr(devinfo.Tarih.Year - 2000) & GetBasStr(devinfo.Tarih.Month) & GetBasStr(devinfo.Tarih.Day) & GetBasStr(devinfo.Tarih.Hour) & GetBasStr(devinfo.Tarih.Minute) & GetBasStr(devinfo.Tarih.Second) & vbNewLine
                End If
                ' Each remaining field is sent only if it differs from the last loaded DeviceInfo;
                ' DeviceInfo itself is not updated here, so the same edits are sent again until
                ' GetDeviceAllInfo reloads it.
                If devinfo.Wifi <> DeviceInfo.Wifi Then
                    stringdata &= "ssid=" & devinfo.Wifi & vbNewLine
                End If
                If devinfo.WifiPass <> DeviceInfo.WifiPass Then
                    stringdata &= "ssidpass=" & devinfo.WifiPass & vbNewLine
                End If
                If devinfo.SetupDate <> DeviceInfo.SetupDate Then
                    stringdata &= "setupdate=" & devinfo.SetupDate & vbNewLine
                End If
                If devinfo.DeviceSerial <> DeviceInfo.DeviceSerial Then
                    stringdata &= "deviceserial=" & devinfo.DeviceSerial & vbNewLine
                End If
                If devinfo.DeviceName <> DeviceInfo.DeviceName Then
                    stringdata &= "devicename=" & devinfo.DeviceName & vbNewLine
                End If
                If devinfo.LocalIp <> DeviceInfo.LocalIp Then
                    stringdata &= "localip=" & devinfo.LocalIp & vbNewLine
                End If
                If devinfo.UserName <> DeviceInfo.UserName Then
                    stringdata &= "username=" & devinfo.UserName & vbNewLine
                End If
                If devinfo.UserPass <> DeviceInfo.UserPass Then
                    stringdata &= "userpass=" & devinfo.UserPass & vbNewLine
                End If
                If devinfo.Phone1 <> DeviceInfo.Phone1 Then
                    stringdata &= "phone1=" & devinfo.Phone1 & vbNewLine
                End If
                If devinfo.Phone2 <> DeviceInfo.Phone2 Then
                    stringdata &= "phone2=" & devinfo.Phone2 & vbNewLine
                End If
                ' Alarm limits are sent as whole numbers through CInt, which rounds halves to the
                ' nearest even number.
                If devinfo.OrtamSicaklikAlarm.AlarmMax <> DeviceInfo.OrtamSicaklikAlarm.AlarmMax Then
                    stringdata &= "osamax=" & CInt(devinfo.OrtamSicaklikAlarm.AlarmMax).ToString & vbNewLine
                End If
                If devinfo.OrtamSicaklikAlarm.AlarmMin <> DeviceInfo.OrtamSicaklikAlarm.AlarmMin Then
                    stringdata &= "osamin=" & CInt(devinfo.OrtamSicaklikAlarm.AlarmMin).ToString & vbNewLine
                End If
                If devinfo.BuzSicaklikAlarm.AlarmMax <> DeviceInfo.BuzSicaklikAlarm.AlarmMax Then
                    stringdata &= "bsamax=" & CInt(devinfo.BuzSicaklikAlarm.AlarmMax).ToString & vbNewLine
                End If
                If devinfo.BuzSicaklikAlarm.AlarmMin <> DeviceInfo.BuzSicaklikAlarm.AlarmMin Then
                    stringdata &= "bsamin=" & CInt(devinfo.BuzSicaklikAlarm.AlarmMin).ToString & vbNewLine
                End If
                If devinfo.NemAlarm.AlarmMax <> DeviceInfo.NemAlarm.AlarmMax Then
                    stringdata &= "namax=" & CInt(devinfo.NemAlarm.AlarmMax).ToString & vbNewLine
                End If
                If devinfo.NemAlarm.AlarmMin <> DeviceInfo.NemAlarm.AlarmMin Then
                    stringdata &= "namin=" & CInt(devinfo.NemAlarm.AlarmMin).ToString & vbNewLine
                End If
                ' With no changes the text is empty, spsetupdata sends nothing, and the result is
                ' True.
                If Not spsetupdata(stringdata) Then Return False
                Return True
            End If
        End If


        Return False
    End Function

    ''' <summary>
    ''' Sends the setup text one key=value line at a time over the link set by SetConfig, and
    ''' returns False as soon as a line fails to go through.
    ''' </summary>
    Private Function spsetupdata(stringdata As String) As Boolean
        Try
            ' RemoveEmptyEntries drops blank pieces, so an empty text sends nothing and still
            ' returns True.
            For Each line In stringdata.Split({vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
                If IsUseConnect = ConnectType.UseSerial Then
                    ' Serial lines are written straight to the port, with no reply awaited.
                    SeriPortDevice.GetSeriPortDevice(SerialName).sp.WriteLine(line)
                Else
                    ' Each line becomes the query string of one GET request as it stands; the
                    ' response is only closed and its body is not read.
                    Dim request As WebRequest = WebRequest.Create(urlhost + "/?" + line)
                    request.Timeout = 8000
                    request.GetResponse().Close()
                End If
            Next
            Return True
        Catch ex As Exception
            ' Any exception stops the loop at that line; lines already sent are not taken back.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Serial reply handler for the allinfo request, with the same tag checks as the network
    ''' thread: a reply lacking either allinfo tag calls GetDeviceAllInfo again, which counts toward
    ''' the retry limit, and a complete one resets Deneme and is parsed.
    ''' </summary>
    Private Sub AllInfoGeldi(os As Object, es As SeriPortDevice.spDevice.SerialResponseEventArgs)
        Dim data = es.ResponseData
        Dim alldatagelirse = data.IndexOf("<allinfo>")
        If alldatagelirse = -1 Then
            GetDeviceAllInfo()
            Exit Sub
        End If
        alldatagelirse = data.IndexOf("</allinfo>")
        If alldatagelirse = -1 Then
            GetDeviceAllInfo()
            Exit Sub
        End If
        Deneme = 0
        AllInfoDataGeldi(data)

    End Sub
#End Region

End Class
