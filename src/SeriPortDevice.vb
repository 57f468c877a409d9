' Keeps one serial connection per device string and runs command-and-reply exchanges on it.
' GetSeriPortDevice looks up or creates an spDevice in the shared SerialDevices dictionary, keyed
' by the full string such as "COM1:115200", and gives a closed cached device a fresh port.
' SeriPortAc parses the port name and optional baud, then opens the port at 8 data bits, no parity
' and one stop bit, with 500 ms timeouts. WriteLine sends a line on a new thread, collects bytes
' until reads keep timing out, and hands the reply to the caller's handler on the WPF dispatcher.
' A lock on synobj makes the exchanges on one device run one at a time.
Imports System.IO.Ports
Imports System.Threading
Public Class SeriPortDevice
    ''' <summary>
    ''' Shared and unlocked; keys are the exact strings passed in, so "COM1" and "COM1:115200"
    ''' become separate entries with separate SerialPort objects for the same port.
    ''' </summary>
    Public Shared SerialDevices As New Dictionary(Of String, spDevice)
    Public Shared Function GetSeriPortDevice(ByVal _nm As String) As spDevice
        Dim spd As spDevice = Nothing 'E:mycommpon:baudrate:mode bilgisi gidiyor.  
        If SerialDevices.TryGetValue(_nm, spd) Then
            ' A cached device whose port is closed, for example after SeriPortKapat, gets a new
            ' SerialPort from SeriPortAc rather than reopening the disposed one.
            If Not spd.sp.IsOpen Then
                spd.SeriPortAc(_nm)
            End If
            If _nm.Split(":").Length > 1 Then
                ' This reassigns the baud from the second field through implicit conversion. For
                ' "COM3:abc", SeriPortAc catches the failed conversion and returns False, then the
                ' matching assignment for a new device throws, and that device is never added.
                spd.sp.BaudRate = _nm.Split(":")(1)
            End If
            Return spd
        Else
            spd = New spDevice(_nm)
            If _nm.Split(":").Length > 1 Then
                spd.sp.BaudRate = _nm.Split(":")(1)
            End If
            ' The device is added even when its port failed to open, so later calls retry the open
            ' through the IsOpen check above.
            SerialDevices.Add(_nm, spd)
            Return spd

        End If
    End Function
    'COM1:115200: BAUD :10/100/1000
    Public Class spDevice
        Public isConnectDevice As Boolean 
        Public SerialName As String
        Public sp As SerialPort = Nothing
        ''' <summary>
        ''' Records the outcome of the last SeriPortAc or SeriPortKapat call; the code here checks
        ''' sp.IsOpen instead.
        ''' </summary>
        Public isseriportopen As Boolean = False
        ''' <summary>
        ''' Opening happens in the constructor, and a failed open leaves the device with a closed sp
        ''' rather than throwing.
        ''' </summary>
        Sub New(ByVal _serialname As String)
            SerialName = _serialname
            SeriPortAc(_serialname)
        End Sub

        ''' <summary>
        ''' Serializes whole write-and-read exchanges in WriteLine so one command's reply bytes are
        ''' not mixed with another's.
        ''' </summary>
        Private synobj As New Object
        ''' <summary>
        ''' Returns True only when it actually closed an open port. The disposed sp stays assigned,
        ''' so later IsOpen checks read False.
        ''' </summary>
        Public Function SeriPortKapat() As Boolean
            If sp IsNot Nothing Then
                If sp.IsOpen Then
                    isseriportopen = False
                    sp.Close()
                    sp.Dispose()
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Returns at once, True when the port is open to send on. The reply arrives later through
        ''' _delegate on the dispatcher thread.
        ''' </summary>
        Public Function WriteLine(ByVal _data As String, ByVal _delegate As EventHandler(Of SerialResponseEventArgs)) As Boolean
            ' Each call starts its own thread, so the caller is not blocked while waiting for the
            ' reply; threads waiting on synobj proceed in no guaranteed order.
            Dim t As New Thread(Sub()
                                    SyncLock synobj
                                        ' The port state is checked inside the lock, so if the
                                        ' port closed in the meantime nothing is sent and the
                                        ' handler is never called.
                                        If sp.IsOpen Then
                                            Dim are As New AutoResetEvent(False)

                                            Dim SerialData As String
                                            ' A write that fails, as on an unplugged device, sends
                                            ' nothing, so the reads below end the reply as "error:".
                                            Try
                                                sp.WriteLine(_data)
                                            Catch ex As Exception
                                            End Try
                                            ' Gives the device 100 ms to start answering before
                                            ' the first read.
                                            Thread.Sleep(100)

                                            SerialData = ""
                                            Dim i As Integer = 0
                                            ' Each ReadByte waits up to ReadTimeout, which is 500
                                            ' ms. A received byte resets i, and three timeouts in
                                            ' a row end the loop, so a reply ends after about 1.5
                                            ' s of silence. Each byte is turned into the Char with
                                            ' that same code.
                                            While (True)
                                                Try
                                                    Dim incomingbyte As Byte = sp.ReadByte()
                                                    i = 0
                                                    SerialData += Convert.ToChar(incomingbyte)
                                                Catch ex As Exception
                                                    i += 1
                                                    If i > 2 Then
                                                        ' A reply with no bytes becomes "error:", while a
                                                        ' partial reply is passed on as received.
                                                        If String.IsNullOrEmpty(SerialData) Then
                                                            SerialData = "error:"
                                                        End If
                                                        Exit While
                                                    End If
                                                End Try
                                            End While

                                            ' The worker blocks on are until the handler has run
                                            ' on the UI thread, even if it throws. The next command
                                            ' waits for the handler to finish.
                                            My.Application.Dispatcher.BeginInvoke(Sub()
                                                                                      Try
                                                                                          _delegate.Invoke(_data, New SerialResponseEventArgs(SerialData))
                                                                                      Finally
                                                                                          are.Set()
                                                                                      End Try

                                                                                  End Sub)
                                            are.WaitOne()


                                        End If
                                    End SyncLock
                                    Return
                                End Sub)
            t.Start()
            ' This reads IsOpen at call time, before the worker runs, so the worker can still find
            ' the port closed later.
            Return sp.IsOpen

        End Function
        ''' <summary>
        ''' Builds a new SerialPort on every call. "COM1:9600" gives port COM1 at 9600 baud, while
        ''' "COM1" alone falls back to 115200.
        ''' </summary>
        Public Function SeriPortAc(ByVal seriportname As String) As Boolean
            Try
                sp = New SerialPort
                If seriportname.Split(":").Length > 1 Then
                    sp.PortName = seriportname.Split(":")(0)
                    sp.BaudRate = Convert.ToInt32(seriportname.Split(":")(1))

                Else
                    sp.PortName = seriportname
                    sp.BaudRate = 115200
                End If
                sp.Parity = IO.Ports.Parity.None
                sp.DataBits = 8
                sp.StopBits = IO.Ports.StopBits.One
                ' With these timeouts, ReadByte throws a TimeoutException when no byte arrives,
                ' and WriteLine's loop counts those exceptions to find the end of a reply.
                sp.ReadTimeout = 500
                sp.WriteTimeout = 500
                sp.DtrEnable = False
                sp.RtsEnable = False
                ' Open failures, such as a missing or busy port, are caught and reported through
                ' the False return.
                sp.Open()
                isseriportopen = True
            Catch ex As Exception
                isseriportopen = False
            End Try
            Return isseriportopen
        End Function
        Public Class SerialResponseEventArgs
            Inherits EventArgs
            ''' <summary>
            ''' Holds the raw text received, or "error:" when nothing arrived.
            ''' </summary>
            Public ResponseData As String
            Public Sub New(ByVal _resp As String)
                ResponseData = _resp
            End Sub
        End Class
    End Class

End Class
