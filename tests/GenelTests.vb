''' <summary>
''' Tests the genel helpers against files in a new temporary folder. The constructor creates the
''' folder and points genel.apppath at it, and Dispose deletes the folder and everything in it.
''' xUnit builds a new instance for each test, so each test starts with an empty folder, but apppath
''' is shared state that every test sets again. The tests cover the IP list kept in iplist.xml, the
''' station definition file, reading a flow value from a random-access record file, XML round trips
''' and small text helpers.
''' </summary>
Public Class GenelTests
    Implements IDisposable

    Private ReadOnly klasor As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(klasor)
        genel.apppath = klasor & Path.DirectorySeparatorChar
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(klasor, True)
    End Sub

    <Fact>
    Public Sub IpListesi_EklerDegistirirSiler()
        genel.Ip_Data_Ekle_Sil(New Ip_Data_Type With {.ip = "127.0.0.1", .bilgi = "A"})
        genel.Ip_Data_Ekle_Sil(New Ip_Data_Type With {.ip = "127.0.0.2", .bilgi = "B"})
        genel.Ip_Data_Ekle_Sil(New Ip_Data_Type With {.ip = "127.0.0.3", .bilgi = "C"}, 1)
        Assert.Null(genel.GetIPData("127.0.0.2"))
        Assert.Equal("C", genel.GetIPData("127.0.0.3").bilgi)

        genel.SetIPDataWithIp("127.0.0.1", New Ip_Data_Type With {.ip = "127.0.0.1", .bilgi = "D"})
        Assert.Equal("D", genel.GetIPData("127.0.0.1").bilgi)

        genel.Ip_Data_Ekle_Sil(Nothing, 0)
        Assert.Equal({"127.0.0.3"}, genel.Ip_Data_Oku().Select(Function(x) x.ip))

        ' A list file that cannot be parsed reads as an empty list, and the helpers go on.
        File.WriteAllText(genel.apppath & "\iplist.xml", "<bozuk")
        ' After the damaged file, the earlier entry is gone, and the next add builds a new list
        ' that can be read back.
        Assert.Null(genel.GetIPData("127.0.0.3"))
        genel.Ip_Data_Ekle_Sil(New Ip_Data_Type With {.ip = "127.0.0.4", .bilgi = "E"})
        Assert.Equal("E", genel.GetIPData("127.0.0.4").bilgi)
    End Sub

    <Fact>
    Public Sub IstasyonDosyasi_YazilirOkunur_IkinciYazimDiskiKorur()
        Dim ds = Path.Combine(klasor, "istasyon.txt")
        genel.istanimyaz(ds, New genel.istasyontanim With {.istn = "1", .suadi = "Su", .ista = "İstasyon", .bolge = "Bölge",
            .acilistarihi = "01.02.2020", .kot = 12.5, .yagisalani = 3.25, .kordinat = "K", .istnot = "Not",
            .telefon = "T", .telefondis = "TD", .modemhq = "M", .havza = "Havza", .sifre = "S"})
        Dim okunan = genel.istanimoku(ds)
        Assert.Equal({"1", "Su", "İstasyon", "Bölge", "01.02.2020", "K", "Not", "T", "TD", "", "Havza", ""},
                     {okunan.istn, okunan.suadi, okunan.ista, okunan.bolge, okunan.acilistarihi, okunan.kordinat,
                      okunan.istnot, okunan.telefon, okunan.telefondis, okunan.modemhq, okunan.havza, okunan.sifre})
        Assert.Equal(12.5F, okunan.kot)
        Assert.Equal(3.25F, okunan.yagisalani)

        ' On this second write, istn, suadi, ista and acilistarihi take the new values, but bolge,
        ' havza and kot keep what is on disk even though new values are given.
        genel.istanimyaz(ds, New genel.istasyontanim With {.istn = "2", .suadi = "Su2", .ista = "İst2", .bolge = "B2",
            .acilistarihi = "03.04.2021", .kot = 99, .havza = "H2"})
        okunan = genel.istanimoku(ds)
        Assert.Equal({"2", "Su2", "İst2", "Bölge", "03.04.2021", "Havza"},
                     {okunan.istn, okunan.suadi, okunan.ista, okunan.bolge, okunan.acilistarihi, okunan.havza})
        Assert.Equal(12.5F, okunan.kot)

        ' A file with fewer fields than a station is written over with the caller's values.
        File.WriteAllText(ds, """1"",""Su""" & vbNewLine)
        ' This time every given field is stored, because the old file has too few fields to keep
        ' any.
        genel.istanimyaz(ds, New genel.istasyontanim With {.istn = "3", .suadi = "Su3", .ista = "İst3", .bolge = "B3",
            .acilistarihi = "05.06.2022", .kot = 7, .havza = "H3"})
        okunan = genel.istanimoku(ds)
        Assert.Equal({"3", "Su3", "İst3", "B3", "05.06.2022", "H3"},
                     {okunan.istn, okunan.suadi, okunan.ista, okunan.bolge, okunan.acilistarihi, okunan.havza})
        Assert.Equal(7.0F, okunan.kot)
    End Sub

    <Fact>
    Public Sub GetDebi_KaydiOkur_EksikDosyaVeBosYol()
        Dim ds = Path.Combine(klasor, "debi.hq")
        Dim hq As New genel.hqtanim
        hq.Initialize()
        hq.deger(7) = 3.5
        ' Writes one hqtanim as record 1 of a random-access file with 5758-byte records, with
        ' deger(7) set to 3.5 so Get_Debi has a known value to find.
        FileOpen(1, ds, OpenMode.Random, OpenAccess.Write, OpenShare.Default, 5758)
        FilePut(1, hq, 1)
        FileClose(1)

        ' Get_Debi returns deger at the given index from the file. A missing file gives -2, and an
        ' empty path gives 0.
        Assert.Equal(3.5F, genel.Get_Debi(ds, 7))
        Assert.Equal(-2.0F, genel.Get_Debi(Path.Combine(klasor, "yok.hq"), 7))
        Assert.Equal(0F, genel.Get_Debi("", 7))
    End Sub

    <Fact>
    Public Sub XmlDosyasi_GidipGelir_BozukKarakterOnarilir()
        Dim ds = Path.Combine(klasor, "liste.xml")
        genel.xmlserializeet(ds, New List(Of String) From {"bir", "iki"})
        Assert.Equal({"bir", "iki"}, genel.xmlreserializeet(ds, GetType(List(Of String))))

        ' Adds the character reference for code 2, which XML 1.0 does not allow. The read still
        ' gives "iki", so the control character is dropped before parsing.
        File.WriteAllText(ds, File.ReadAllText(ds).Replace("iki", "i&#x2;ki"))
        Assert.Equal({"bir", "iki"}, genel.xmlreserializeet(ds, GetType(List(Of String))))
    End Sub

    <Fact>
    Public Sub MetinYardimcilari()
        ' The day and month are padded to two digits and joined with dots.
        Assert.Equal("05.03.2013", genel.GetTarih(New Date(2013, 3, 5)))
        Assert.Equal("15.11.2013", genel.GetTarih(New Date(2013, 11, 15)))

        ' The "/" is dropped, while "\" and ":" are kept.
        Assert.Equal("C:\a\bc.txt", genel.Invalidpathtemizle("C:\a\b/c.txt"))
        Assert.Equal("", genel.Invalidpathtemizle(""))

        Assert.Equal({"1", "2"}, genel.GetStringsTwoReferance("<a>1</a><a>2</a>", "<a>", "</a>"))
        ' When there is no match, the result is one empty string, not an empty array.
        Assert.Equal({""}, genel.GetStringsTwoReferance("<b>1</b>", "<a>", "</a>"))
    End Sub

End Class
