''' <summary>
''' Holds the settings of one station as a plain record, with nearly every field a String, including
''' flag-like and numeric ones such as aktif, webtest and AltId, so readers must convert them
''' themselves. AltId is assigned the integer 0, which becomes the text "0". Endpoint fields cover a
''' network address with port, and also isSerial with a serial port name and baud. The Friend
''' fields, such as DatalarAlindi and the two data-source names, start False or empty and are
''' visible only inside the assembly.
''' </summary>
Public Class Ip_Data_Type
    Public ip As String
    Public port As String
    Public LimTuru As String 'Nivo/Nigraf 
    Public bilgi As String
    Public grup As String
    Public clientmaksalarm As String
    Public otokayit As String
    Public otokayitsiklik As String
    Public yenileme As String
    Public yenilemesiklik As String
    Public limnigrafdatakayitformat As String
    Public ortalamakullan As String
    Public gunsonuarddosolustur As String
    Public alarmverirsemailat As String
    Public cm_or_m As String
    Public anlikzamanlayicitut As String
    Public aktif As String
    Public debiakimdosyasi As String
    Public Enlem As String
    Public Boylam As String
    Public Yatak As String
    Public ResimKonumu As String

    Public YuzeyAlan As String
    Public iprenk As String
    Public ipnot As String
    Public IstasyonNo As String
    Public IstasyonBolge_Adi As String
    Public KayitDataKonum As String = ""
    Public AnlikKayitDataKonum As String = ""
    Public AltId As String = 0
    Public KayitSistemi As String = "0"
    Public sqlname As String = ""
    Public webserviceurl As String
    Public webtest As String = "False"
    Friend isSerial As Boolean = False
    Friend SerialPortName As String = ""
    Friend SerialPortBaud As String = ""
    Friend AnlikDatads As String = "" 'database buna atılır.--- database ismidir bu 
    Friend KayitDatads As String = ""
    Friend DatalarAlindi As Boolean = False
End Class
