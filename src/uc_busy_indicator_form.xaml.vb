''' <summary>
''' Declares an empty class with no fields, methods or event handlers of its own.
''' </summary>
Public Class uc_busy_indicator_form

End Class
