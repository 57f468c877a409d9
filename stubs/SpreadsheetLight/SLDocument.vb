' Stand-in for the SpreadsheetLight library, which no package registry serves. It holds only
' what BrabeZo uses and hands the work on to ClosedXML, which writes a real .xlsx file.
Imports ClosedXML.Excel

Namespace SpreadsheetLight

    ''' <summary>
    ''' One workbook with one sheet; rows and columns count from 1.
    ''' </summary>
    Public Class SLDocument
        Private ReadOnly workbook As New XLWorkbook()
        Private ReadOnly sheet As IXLWorksheet = workbook.AddWorksheet("Sheet1")

        Public Sub SetCellValue(row As Integer, column As Integer, data As String)
            sheet.Cell(row, column).Value = data
        End Sub

        Public Sub SetCellValue(row As Integer, column As Integer, data As Double)
            sheet.Cell(row, column).Value = data
        End Sub

        Public Sub SaveAs(fileName As String)
            workbook.SaveAs(fileName)
        End Sub
    End Class

End Namespace
