Imports System.Data.SqlClient
Imports SpreadsheetLight
Imports System.IO.Ports

Module genel

    Public Event OnLocalDevicesRefreshed()

    ''' <summary>
    ''' Clears the list, then probes each local address in turn on the calling thread; the list is
    ''' complete only once OnLocalDevicesRefreshed is raised.
    ''' </summary>
    Public Sub RefreshLocalDevices()
        ListLocalDevices.Clear()

        Dim IPList As List(Of String) = brarevo_data.CalculateAllLocalNetworkIPsWithoutThisComputer()

        For Each ipone As String In IPList
            Dim dev As New brarevo_device_01
            dev.SetConfig(brarevo_device_01.ConnectType.UseLocalNetwork, ipone)
            dev.Connect()
            If dev.connected Then
                ListLocalDevices.Add(ipone)
            End If
        Next
        RaiseEvent OnLocalDevicesRefreshed()
    End Sub

    Public ListLocalDevices As New List(Of String)

    Public sTarihAy() As String = {"Ocak", "Şubat", "Mart", "Nisan",
                                                             "Mayıs", "Haziran", "Temmuz", "Ağustos", "Eylül", "Ekim", "Kasım", "Aralık"}

    ''' <summary>
    ''' Starts at Monday, not Sunday like DayOfWeek.
    ''' </summary>
    Public sTarihGun() As String = {"Pazartesi", "Salı", "Çarşamba",
                                                             "Perşembe", "Cuma", "Cumartesi", "Pazar"}

End Module
