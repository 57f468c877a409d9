''' <summary>
''' Declares a class with no members, so it adds no behavior in code.
''' </summary>
Public Class uc_busy_indicator

End Class
