' Manages one serial port for the device window. SeriPortAc opens it at 115200 baud, 8N1, no
' handshake, with DTR raised. SeriPortKapat closes and disposes it. Both methods keep the
' isseriportopen flag in step.
Imports System.Windows
Imports System.Windows.Input
Public Class frmAddDevices
    Dim sp As System.IO.Ports.SerialPort = Nothing
    ''' <summary>
    ''' Acts only when sp exists and is open. The returned Nothing converts to False, so the result
    ''' is always False.
    ''' </summary>
    Public Function SeriPortKapat() As Boolean
        If sp IsNot Nothing Then
            If sp.IsOpen Then
                isseriportopen = False
                sp.Close()
                sp.Dispose()
            End If
        End If
        Return Nothing
    End Function
    Public Function SeriPortAc(ByVal seriportname As String) As Boolean
        ' While the flag is already True, no new port is created and True is returned.
        If isseriportopen = False Then
            Try
                sp = New System.IO.Ports.SerialPort
                sp.PortName = seriportname
                sp.BaudRate = 115200
                sp.Handshake = IO.Ports.Handshake.None
                sp.Parity = IO.Ports.Parity.None
                sp.DataBits = 8
                sp.StopBits = IO.Ports.StopBits.One
                sp.ReadTimeout = 200
                sp.WriteTimeout = 50
                sp.DtrEnable = True
                sp.Open()
                isseriportopen = True
            Catch ex As Exception
                isseriportopen = False
            End Try
        Else
            isseriportopen = True
        End If
        If isseriportopen = False Then
            If sp.IsOpen Then
                sp.Close()
            End If
        End If
        Return isseriportopen
    End Function
    Public isseriportopen As Boolean = False
    Private Sub vLinkButton_MouseLeftButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)

    End Sub
End Class
