''' <summary>
''' Holds one record made of a Date and three Integer properties.
''' </summary>
Public Class vDataType
    Property Tarih As Date
    Property OrtamSicaklik As Integer
    Property OrtamNem As Integer
    Property BuzSicaklik As Integer
End Class
