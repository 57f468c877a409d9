''' <summary>
''' Holds one device's record as plain read-write properties: identity, network and login settings,
''' phone numbers, dates, current readings and three alarm settings. It has no logic, so nothing
''' here checks or converts values.
''' </summary>
Public Class DeviceInfo

    Public Property SetupDate As String

    Public Property DeviceSerial As String

    Public Property DeviceName As String

    Public Property Status As String

    Public Property Tarih As Date

    Public Property Ip As String

    Public Property Wifi As String

    Public Property WifiPass As String

    Public Property UserName As String

    Public Property UserPass As String

    Public Property Phone1 As String

    Public Property Phone2 As String

    Public Property StartedDate As Date

    Public Property LocalIp As String

    ''' <summary>
    ''' Each Alarm property starts with its own new instance, so reading one gives Nothing only if a
    ''' caller assigns Nothing.
    ''' </summary>
    Public Property BuzSicaklikAlarm As New Alarm()

    Public Property OrtamSicaklikAlarm As New Alarm()

    Public Property NemAlarm As New Alarm()

    Public Property EndedDate As Date

    Public Property OrtamSicaklik As Double

    Public Property OrtamNem As Double

    Public Property BuzdolabiSicaklik As Double

    Class Alarm
        Public Property AlarmMax As Double
        Public Property AlarmMin As Double
        Public Property AlarmIzin As Boolean
    End Class
End Class
