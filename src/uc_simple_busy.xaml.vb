' A busy overlay that places itself in a given Grid and shows a message followed by one to three
' dots, cycling once a second on a DispatcherTimer. ShowThis moves it from any earlier Grid to the
' new one, sets the text and starts the timer. CloseThis stops the timer and removes it from that
' Grid, so ShowThis must have run first.
Imports System.Windows.Controls
Imports System.Windows.Threading
Public Class uc_simple_busy
    Dim cnt As Grid
    Dim dispatcherTimer As DispatcherTimer
    Dim strinf As String = "Lütfen Bekleyiniz"
    Dim iplus As Integer = 0
    Public Function ShowThis(ByVal _cnt As Grid, Optional ByVal strinfo As String = "Lütfen Bekleyiniz.") As Boolean
        ' Showing again on the same Grid skips the removal, and the Contains check below keeps it
        ' from being added twice.
        If cnt Is _cnt Then

        Else
            If Not cnt Is Nothing Then
                Try
                    cnt.Children.Remove(Me)
                Catch ex As Exception

                End Try
            End If
        End If
        Try
            cnt = _cnt
            If Not cnt.Children.Contains(Me) Then cnt.Children.Add(Me)
            strinf = strinfo
            dispatcherTimer.Start()
        Catch ex As Exception

        End Try
        Return True
    End Function
    Public Function CloseThis() As Boolean
        dispatcherTimer.Stop()
        cnt.Children.Remove(Me)
        Return True
    End Function
    Public Sub New()
        InitializeComponent()
        dispatcherTimer = New DispatcherTimer
        AddHandler dispatcherTimer.Tick, AddressOf saattimer
        dispatcherTimer.Interval = New TimeSpan(0, 0, 0, 1)
        saattimer(Nothing, Nothing)
    End Sub
    Private Sub saattimer(ByVal sender As Object, ByVal e As System.EventArgs)
        iplus += 1
        ' iplus runs 1, 2, 0, so the constructor's first call shows two dots, then ticks give
        ' three, then one.
        If iplus > 2 Then iplus = 0
        If iplus = 0 Then
            lblstatus.Content = strinf & "."
        ElseIf iplus = 1 Then
            lblstatus.Content = strinf & ".."
        ElseIf iplus = 2 Then
            lblstatus.Content = strinf & "..."
        End If
    End Sub
End Class
