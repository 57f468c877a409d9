''' <summary>
''' Holds three public string fields, Name, Path and Image, and has no behaviour.
''' </summary>
Public Class cExplorerItem
    Public Name, Path, Image As String
End Class
