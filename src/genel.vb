' Shared helpers for a desktop program. A background scan probes every host in the local IPv4 /24
' on port 8080 and collects responders in a shared list, raising an event for each new one. The
' shared constructor runs sistemyenile before any shared member is used, so apppath points at an
' existing folder. Through apppath, a list of Ip_Data_Type entries in iplist.xml is rewritten by
' read-modify-write on every change. Station definitions and hqtanim records use classic VB file
' I/O, always on file number 1, so Get_Debi, istanimoku and istanimyaz must not overlap.
Imports System.Xml.Serialization
Imports System.IO
Imports System.Net

Public Class genel
    ''' <summary>
    ''' Fixed-layout record for random-access files: 1001 singles × 4 = 4004, plus 1000 + 50 + 200
    ''' string bytes, plus 63 dates × 8 = 504, gives the 5758-byte record length Get_Debi opens
    ''' with.
    ''' </summary>
    Public Structure hqtanim
        <VBFixedArray(1000)> Dim deger() As Single         'gun verileri bulunuyor. her deger bir gun demek oluyor
        <VBFixedString(1000)> Dim eldesi As String            'diger hidrolik hesaplarindan sonra hangi degerlerin kullanilacagi bu degerlerde saklanacak
        <VBFixedArray(30)> Dim tarihbas() As Date                 'aylik kestirimler icin tarih referanse olusturuyor
        <VBFixedArray(30)> Dim tarihson() As Date
        Dim olusturmat As Date
        <VBFixedString(50)> Dim giren As String
        <VBFixedString(200)> Dim dusunceler As String
        ''' <summary>
        ''' A structure's arrays start unallocated, so they must be sized to the declared bounds
        ''' before FileGet fills them, or the fixed layout cannot be read.
        ''' </summary>
        Sub Initialize()
            ReDim deger(1000)
            ReDim tarihbas(30)
            ReDim tarihson(30)
        End Sub
    End Structure

    ''' <summary>
    ''' Fixed-length strings keep each record the same size in a random-access file.
    ''' </summary>
    Public Structure sutanim
        Dim dtar As Date                       'veri tarihi
        Dim dmse As Int16                       'dolum mevcut seviyesi
        Dim dmsa As Date                        'dolum mevcut seviyesi alinma tarihi
        Dim dnse As Int16                       'dolum normal seviyesi
        Dim dnsa As Date                       'dolum normal seviyesi alinma tarihi
        Dim dose As Single                      'dolum son eklenen su (m3 cinsinden)(su isleri mudurlugu servis ile verilebiliyor)
        <VBFixedString(12)> Dim aldigi As String                    'dolumu yapan kisi
        <VBFixedString(12)> Dim dosyasi As String                   'dolumun hangi dosyada yapildigi
    End Structure

    ''' <summary>
    ''' Field order matches the sequential file layout used by istanimoku, where telefon comes
    ''' before telefondis.
    ''' </summary>
    Public Class istasyontanim
        Public istn As String
        Public suadi As String
        Public ista As String
        Public bolge As String
        Public acilistarihi As String
        Public kot As Single
        Public yagisalani As Single
        Public kordinat As String
        Public istnot As String
        Public telefondis As String
        Public telefon As String
        Public modemhq As String
        Public havza As String
        Public sifre As String
    End Class

    ''' <summary>
    ''' Entries look like the scan prefix plus host number and ":8080"; scanner threads change it
    ''' under SyncLock, so readers on other threads should lock it too.
    ''' </summary>
    Public Shared ListLocalDevices As New List(Of String)
    Public Delegate Sub OnLocalDevicesRefreshedEventHandler()
    ''' <summary>
    ''' Raised on scanner worker threads, once per newly added device, so UI handlers must marshal
    ''' to their own thread.
    ''' </summary>
    Public Shared Event OnLocalDevicesRefreshed As OnLocalDevicesRefreshedEventHandler
    ''' <summary>
    ''' Returns at once, and all work runs on a background thread. That thread starts 255 probe
    ''' threads 120 ms apart, so launching alone takes about 30.6 seconds, and each probe may wait
    ''' up to 10 seconds more.
    ''' </summary>
    Public Shared Sub RefreshLocalDevices()
        Dim nthread As New System.Threading.Thread(Sub()
                                                       Dim hostentry As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName)
                                                       Dim ipadres As String = ""
                                                       ' When the host has several IPv4 addresses, the last
                                                       ' one in the list sets the prefix; with none, the
                                                       ' prefix stays empty and every request creation
                                                       ' fails silently.
                                                       For Each adres As IPAddress In hostentry.AddressList
                                                           If adres.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                                                               ipadres = adres.ToString
                                                               Dim parcalar() As String = ipadres.Split("."c)
                                                               If parcalar.Length = 4 Then
                                                                   ipadres = "http://" & parcalar(0) & "." & parcalar(1) & "." & parcalar(2) & "."
                                                               End If
                                                           End If
                                                       Next
                                                       For n As Integer = 1 To 255
                                                           ' The host number comes through Start rather than
                                                           ' the loop variable, so each thread gets its own
                                                           ' value.
                                                           Dim tarayici As New System.Threading.Thread(Sub(i As Integer)
                                                                                                           Try
                                                                                                               ' Any non-empty response body to this query counts
                                                                                                               ' as a device; timeouts and refused connections end
                                                                                                               ' in the empty Catch.
                                                                                                               Dim istek As WebRequest = WebRequest.Create(ipadres & i.ToString & ":8080/?who=")
                                                                                                               istek.Timeout = 10000
                                                                                                               Dim okuyucu As New StreamReader(istek.GetResponse.GetResponseStream)
                                                                                                               Dim veri As String = okuyucu.ReadToEnd
                                                                                                               okuyucu.Close()
                                                                                                               If Not String.IsNullOrEmpty(veri) Then
                                                                                                                   ' Entries persist across refreshes, and this check
                                                                                                                   ' keeps an address from being added twice. The lock
                                                                                                                   ' keeps other scanner threads and the UI out meanwhile.
                                                                                                                   SyncLock ListLocalDevices
                                                                                                                   For Each cihaz As String In ListLocalDevices
                                                                                                                       If cihaz = ipadres & i.ToString & ":8080" Then
                                                                                                                           Return
                                                                                                                       End If
                                                                                                                   Next
                                                                                                                   ListLocalDevices.Add(ipadres & i.ToString & ":8080")
                                                                                                                   End SyncLock
                                                                                                                   ' Raised after the lock is released, and skipped
                                                                                                                   ' when Return left early for a duplicate.
                                                                                                                   RaiseEvent OnLocalDevicesRefreshed()
                                                                                                               End If
                                                                                                           Catch ex As Exception

                                                                                                           End Try
                                                                                                       End Sub)
                                                           tarayici.Start(n)
                                                           System.Threading.Thread.Sleep(120)
                                                       Next
                                                   End Sub)
        nthread.Start()
    End Sub
#Region "global"
    ''' <summary>
    ''' Index 0 is January; the day list starts with Monday.
    ''' </summary>
    Public Shared sTarihAy() As String = {"Ocak", "Şubat", "Mart", "Nisan", "Mayıs", "Haziran", "Temmuz", "Ağustos", "Eylül", "Ekim", "Kasım", "Aralık"}
    Public Shared sTarihGun() As String = {"Pazartesi", "Salı", "Çarşamba", "Perşembe", "Cuma", "Cumartesi", "Pazar"}
    ''' <summary>
    ''' Full path of the running assembly file, not a folder.
    ''' </summary>
    Public Shared apppath2 As String = System.Reflection.Assembly.GetExecutingAssembly.Location
    ''' <summary>
    ''' Default only; the shared constructor replaces it from settings.
    ''' </summary>
    Public Shared apppath As String = "c:\peminternet2013\"
    ''' <summary>
    ''' Runs before the first use of any shared member, so apppath is settled and its folder exists
    ''' by then.
    ''' </summary>
    Shared Sub New()
        sistemyenile()
    End Sub
    ''' <summary>
    ''' Builds day.month.year, zero-padding day and month to two digits; day 5 of month 3 gives
    ''' "05.03." followed by the year, which is not padded.
    ''' </summary>
    Public Shared Function GetTarih(ByVal tar As Date) As String
        Try
            Dim dstr As String = ""
            Dim ystr As String = ""
            If tar.Day < 10 Then
                dstr &= "0" & tar.Day
            Else
                dstr &= tar.Day
            End If
            If tar.Month < 10 Then
                ystr &= "0" & tar.Month
            Else
                ystr &= tar.Month
            End If
            Return dstr & "." & ystr & "." & tar.Year
        Catch ex As Exception
            ' Fallback format depends on the current culture.
            Return tar.ToShortDateString
        End Try
    End Function
    ''' <summary>
    ''' An empty or invalid setting makes CreateDirectory throw, and the fixed default folder is
    ''' used instead; calling it again reapplies a changed setting.
    ''' </summary>
    Public Shared Sub sistemyenile()
        Try
            apppath = My.Settings.appklasoru
            If Not Directory.Exists(apppath) Then
                Directory.CreateDirectory(apppath)
            End If
        Catch ex As Exception
            apppath = "c:\peminternet2013\"
            If Not Directory.Exists(apppath) Then
                Directory.CreateDirectory(apppath)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Only the part after the last backslash is cleaned, so "d\a?b" becomes "d\ab"; with no
    ''' backslash the whole string is treated as the file name.
    ''' </summary>
    Public Shared Function Invalidpathtemizle(ByVal str As String) As String
        If str <> "" Then
            Try
                Dim derize As String = str.Substring(0, str.LastIndexOf("\") + 1)
                Dim dosya = str.Substring(str.LastIndexOf("\") + 1)
                Dim c() As Char = Path.GetInvalidFileNameChars
                For Each c_ID As Char In c
                    dosya = dosya.Replace(c_ID, "")
                Next c_ID
                Return derize & dosya
            Catch ex As Exception
                Return str
            End Try
        Else
            Return str
        End If
    End Function
    ''' <summary>
    ''' Reads the first record and returns its value at index sev. It gives 0 for a null or empty
    ''' path, -2 when the file is missing, and -1 on any read error, including sev outside 0 to
    ''' 1000.
    ''' </summary>
    Public Shared Function Get_Debi(ByVal source As String, ByVal sev As Integer) As Single
        If source Is Nothing Then
            Return 0
        ElseIf source = "" Then
            Return 0
        ElseIf File.Exists(source) Then
            Try
                FileOpen(1, source, OpenMode.Random, OpenAccess.Read, OpenShare.Default, 5758)
                Dim hq As New hqtanim
                hq.Initialize()
                FileGet(1, hq, 1)
                FileClose(1)
                If hq.deger(sev) = 0 Then
                    Return 0
                End If
                Return hq.deger(sev)
            Catch ex As Exception
                ' Releases file number 1 so later callers of it can open files.
                FileClose(1)
                Return -1
            End Try
        Else
            Return -2
        End If
    End Function
    ''' <summary>
    ''' Appends a timestamped line to the log in the settings folder, and any failure is swallowed.
    ''' The log file is deleted once it exceeds 512000 bytes, so it restarts small.
    ''' </summary>
    Public Shared Sub errlogadd(ByVal str As String)
        Try
            If Not Directory.Exists(My.Settings.appklasoru) Then
                Directory.CreateDirectory(My.Settings.appklasoru)
            End If
            Dim errlogfiles As String = My.Settings.appklasoru & "\Error Log.dat"
            Try
                Dim finfo As New FileInfo(errlogfiles)
                ' Throws when the log does not exist yet, which the inner Catch absorbs.
                If finfo.Length > 512000 Then
                    File.Delete(errlogfiles)
                End If
            Catch ex As Exception

            End Try
            ' Out-of-memory text triggers a restart: a new instance starts and this process ends,
            ' so the message itself is never written. The nested call logs a line without that
            ' text, so it does not recurse further.
            If str.IndexOf("System.OutOfMemoryException:") <> -1 Then
                errlogadd("Application reset starting...")
                Process.Start(System.Windows.Application.ResourceAssembly.Location)
                System.Windows.Application.Current.Shutdown()
                Process.GetCurrentProcess.Kill()
                End
            End If
            File.AppendAllText(errlogfiles, Now.ToString & " : " & str & vbNewLine)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Overwrites the file. A failed serialization only closes the writer, so the file may be left
    ''' partial and the caller is not told, while an error opening the file reaches the caller.
    ''' </summary>
    Public Shared Sub xmlserializeet(ByVal source As String, ByVal obj As Object)
        Dim writer As TextWriter = New StreamWriter(source)
        Dim serializer As XmlSerializer = New XmlSerializer(obj.GetType)
        Try
            serializer.Serialize(writer, obj)
            writer.Close()
        Catch ex As Exception
            writer.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Tries up to four times. After each of the first three failures it strips the listed
    ''' sequences from the file on disk and retries, and after the fourth it returns Nothing. Errors
    ''' opening or reading the file still reach the caller.
    ''' </summary>
    Public Shared Function xmlreserializeet(ByVal source As String, ByVal tp As Type) As Object
        Dim n As Integer = 0
XmlReTry:
        Dim reader As TextReader = New StreamReader(source)
        Dim deserializer As XmlSerializer = New XmlSerializer(tp)
        Try
            Dim kok = deserializer.Deserialize(reader)
            reader.Close()
            Return kok
        Catch ex As Exception
            reader.Close()
            n += 1
            If n > 3 Then
                Return Nothing
            End If
            Dim satir As String = File.ReadAllText(source)
            ' A reference to control character 2 is rejected by XML 1.0 parsers.
            satir = satir.Replace("&#x2;", "")
            ' The longer pattern is removed before the shorter one below, which would otherwise
            ' leave its tail behind.
            satir = satir.Replace(ChrW(&H9A) & "&#x5;", "")
            satir = satir.Replace(ChrW(&H9A) & "&#x", "")
            File.WriteAllText(source, satir)
            GoTo XmlReTry
        End Try
    End Function

    ''' <summary>
    ''' Returns each text between an occurrence of nm and the next nm2 after it, searching again
    ''' right after each nm. For "&lt;a&gt;1&lt;/a&gt;&lt;a&gt;2&lt;/a&gt;" with "&lt;a&gt;" and
    ''' "&lt;/a&gt;" this gives "1" then "2". A result is never empty: no match, or any exception,
    ''' yields a single "".
    ''' </summary>
    Public Shared Function GetStringsTwoReferance(ByVal datas As String, ByVal nm As String, ByVal nm2 As String) As List(Of String)
        Dim sonuc As New List(Of String)
        Try
            Dim st As Integer = 0
            Dim iz As Integer = 0
            Dim iz2 As Integer = 0
            Do
                iz = 0
                iz = datas.IndexOf(nm, st)
                If iz = -1 Then Exit Do
                st = iz + nm.Length
                iz2 = datas.IndexOf(nm2, st)
                If iz2 = -1 Then Exit Do
                st = iz + nm.Length
                sonuc.Add(datas.Substring(st, iz2 - st))
            Loop
        Catch ex As Exception

        End Try
        If sonuc.Count = 0 Then sonuc.Add("")
        Return sonuc
    End Function
    ''' <summary>
    ''' Reads iplist.xml on every call and returns the first entry whose ip matches, or Nothing.
    ''' </summary>
    Public Shared Function GetIPData(ByVal ip As String) As Ip_Data_Type
        Dim dt As List(Of Ip_Data_Type) = Ip_Data_Oku()
        For Each ipdt As Ip_Data_Type In dt
            If ipdt.ip = ip Then
                Return ipdt
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Replaces only the first match; with no match the list is saved back unchanged.
    ''' </summary>
    Public Shared Sub SetIPDataWithIp(ByVal ip As String, ByVal dt As Ip_Data_Type)
        Dim ipdata As List(Of Ip_Data_Type) = Ip_Data_Oku()
        Dim i As Integer
        For i = 0 To ipdata.Count - 1
            If ipdata(i).ip = ip Then
                ipdata(i) = dt
                Exit For
            End If
        Next
        Ip_Data_Kaydet(ipdata)
    End Sub
    ''' <summary>
    ''' With the default -1, ipdata is appended; with an index, Nothing removes that entry and
    ''' anything else replaces it. An index out of range throws before saving, so the file stays as
    ''' it was.
    ''' </summary>
    Public Shared Sub Ip_Data_Ekle_Sil(ByVal ipdata As Ip_Data_Type, Optional ByVal no As Integer = -1)
        Dim ipdt As List(Of Ip_Data_Type) = Ip_Data_Oku()
        If no = -1 Then
            ipdt.Add(ipdata)
        ElseIf ipdata Is Nothing Then
            ipdt.RemoveAt(no)
        Else
            ipdt(no) = ipdata
        End If
        Ip_Data_Kaydet(ipdt)
    End Sub
    ''' <summary>
    ''' Save errors are swallowed, so a failed write leaves the caller unaware.
    ''' </summary>
    Public Shared Sub Ip_Data_Kaydet(ByVal dt As List(Of Ip_Data_Type))
        Try
            Dim dsource As String = genel.apppath & "\iplist.xml"
            xmlserializeet(dsource, dt)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' A missing or unreadable file gives an empty list, never Nothing.
    ''' </summary>
    Public Shared Function Ip_Data_Oku() As List(Of Ip_Data_Type)
        Dim sonuc As List(Of Ip_Data_Type) = New List(Of Ip_Data_Type)
        Try
            Dim dsource As String = genel.apppath & "\iplist.xml"
            ' A file that keeps failing to parse gives Nothing, and the empty list stays.
            sonuc = If(xmlreserializeet(dsource, GetType(List(Of Ip_Data_Type))), sonuc)
        Catch ex As Exception

        End Try
        Return sonuc
    End Function
    ''' <summary>
    ''' Reads the fields with Input in file order. kot and yagisalani are stored multiplied by 100,
    ''' so a stored 12345 reads back as 123.45.
    ''' </summary>
    Public Shared Function istanimoku(ByVal ds As String) As istasyontanim
        Dim istasyon As New istasyontanim
        FileOpen(1, ds, OpenMode.Input, OpenAccess.Read)
        ' A short or malformed file still throws to the caller, but is closed first.
        Try
            Input(1, istasyon.istn)
            Input(1, istasyon.suadi)
            Input(1, istasyon.ista)
            Input(1, istasyon.bolge)
            Input(1, istasyon.acilistarihi)
            Input(1, istasyon.kot)
            Input(1, istasyon.yagisalani)
            Input(1, istasyon.kordinat)
            Input(1, istasyon.istnot)
            Input(1, istasyon.telefon)
            Input(1, istasyon.telefondis)
            Input(1, istasyon.modemhq)
            Input(1, istasyon.havza)
            Input(1, istasyon.sifre)
        Finally
            FileClose(1)
        End Try
        istasyon.kot = istasyon.kot / 100
        istasyon.yagisalani = istasyon.yagisalani / 100
        Return istasyon
    End Function
    ''' <summary>
    ''' Values already in the file override those passed in for bolge and every later field. That
    ''' changes the caller's object too, since istasyontanim is a class. istn, suadi and ista are
    ''' skipped, so the passed values are kept, and acilistarihi becomes today's date only when the
    ''' stored one is empty.
    ''' </summary>
    Public Shared Sub istanimyaz(ByVal ds As String, ByVal istasyon As istasyontanim)
        Dim temp As String = ""
        Try
            FileOpen(1, ds, OpenMode.Input, OpenAccess.Read)
            Input(1, temp)
            Input(1, temp)
            Input(1, temp)
            Input(1, istasyon.bolge)
            Input(1, temp)
            If temp = "" Then
                istasyon.acilistarihi = Now.ToShortDateString
            End If
            Input(1, istasyon.kot)
            Input(1, istasyon.yagisalani)
            Input(1, istasyon.kordinat)
            Input(1, istasyon.istnot)
            Input(1, istasyon.telefon)
            Input(1, istasyon.telefondis)
            Input(1, istasyon.modemhq)
            Input(1, istasyon.havza)
            Input(1, istasyon.sifre)
            ' Puts kot and yagisalani back into the units istanimoku returns, before they are
            ' scaled up again below.
            istasyon.kot = istasyon.kot / 100
            istasyon.yagisalani = istasyon.yagisalani / 100
            FileClose(1)
        Catch ex As Exception
            ' A file that is short or malformed is closed, so it can be written below.
            FileClose(1)
        End Try
        ' Output mode truncates the file; Write emits comma-separated quoted fields in the order
        ' istanimoku reads them.
        FileOpen(1, ds, OpenMode.Output, OpenAccess.Write)
        Write(1, istasyon.istn)
        Write(1, istasyon.suadi)
        Write(1, istasyon.ista)
        Write(1, istasyon.bolge)
        Write(1, istasyon.acilistarihi)
        ' Multiplying by 100 reverses the division on reading, so 123.45 is stored as 12345.
        Write(1, istasyon.kot * 100.0)
        Write(1, istasyon.yagisalani * 100.0)
        Write(1, istasyon.kordinat)
        Write(1, istasyon.istnot)
        Write(1, istasyon.telefon)
        Write(1, istasyon.telefondis)
        ' modemhq's position is always written empty, as is sifre's two lines below.
        Write(1, "")
        Write(1, istasyon.havza)
        Write(1, "")
        FileClose(1)
    End Sub
#End Region

End Class
