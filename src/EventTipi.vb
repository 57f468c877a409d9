''' <summary>
''' Holds one timestamped result with an error flag and message, all set by the constructor; str
''' stays Nothing until other code assigns it.
''' </summary>
Public Class EventTipi
    Public _Error As Boolean
    Public _ErrorMessage As String
    Public _Tarih As DateTime
    Public str As String
    Public Sub New(ByVal dt As DateTime, ByVal err As Boolean, ByVal errmsg As String)
        _Error = err
        _ErrorMessage = errmsg
        _Tarih = dt
    End Sub
End Class
