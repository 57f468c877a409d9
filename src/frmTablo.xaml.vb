' Shows the readings in myDataList in a grid and exports them to an .xlsx file with
' SpreadsheetLight. Each reading has a timestamp and three measurements. One export writes a row
' per reading, and the other groups readings by calendar day and writes each day's averages. Both
' ask for a path first and do nothing if the dialog is cancelled. Both put headers on row 1 and
' open the saved file afterwards.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports SpreadsheetLight
Imports Microsoft.Win32
Imports System.Diagnostics
Public Class frmTablo
    ''' <summary>
    ''' This list is bound to the grid on load. A List raises no change notifications, so the grid
    ''' shows the items present when it is bound.
    ''' </summary>
    Public myDataList As New List(Of vDataType)

    Private Sub frmTablo_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim dated As New DataGridTextColumn
        Dim btempd As New DataGridTextColumn
        Dim otempd As New DataGridTextColumn
        Dim nem As New DataGridTextColumn

        dgv.Columns.Add(dated)
        dgv.Columns.Add(btempd)
        dgv.Columns.Add(otempd)
        dgv.Columns.Add(nem)

        ' Binding paths are vDataType property names resolved at runtime. A misspelt one leaves
        ' its column empty rather than failing to compile.
        dated.Binding = New System.Windows.Data.Binding("Tarih")
        btempd.Binding = New System.Windows.Data.Binding("BuzSicaklik")
        otempd.Binding = New System.Windows.Data.Binding("OrtamSicaklik")
        nem.Binding = New System.Windows.Data.Binding("OrtamNem")
        dated.Header = "Tarih"
        btempd.Header = "Buzdolabı Sıcaklık"
        otempd.Header = "Ortam Sıcaklık"
        nem.Header = "Nem"
        Me.dgv.ItemsSource = myDataList



    End Sub

    Private Sub vbtnexeleaktar_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles vbtnexeleaktar.MouseLeftButtonUp
        Dim _svdlg As New SaveFileDialog
        _svdlg.Filter = "Excel File|*.xlsx"
        ' The default name is today's short date with any dots turned into underscores, so a
        ' dotted culture format still gives a usable file name.
        _svdlg.FileName = Now.ToShortDateString.Replace(".", "_") & ".xlsx"
        If _svdlg.ShowDialog = True Then
            Dim sldoc As New SLDocument
            sldoc.SetCellValue(1, 1, "Tarih")
            sldoc.SetCellValue(1, 2, "Buzdolabı Sıcaklığı(C)")
            sldoc.SetCellValue(1, 3, "Ortam Sıcaklığı(C)")
            sldoc.SetCellValue(1, 4, "NEM(%)")
            ' Starts at 1 and is incremented before each write, so data begins on row 2 under the
            ' headers. For example, three readings fill rows 2 to 4.
            Dim idx As Integer = 1
            For i As Integer = 0 To myDataList.Count - 1
                idx += 1
                ' Date and time are joined into one text cell in the current culture's format, not
                ' stored as a spreadsheet date.
                sldoc.SetCellValue(idx, 1, myDataList(i).Tarih.ToShortDateString & " " & myDataList(i).Tarih.ToLongTimeString)
                sldoc.SetCellValue(idx, 2, myDataList(i).BuzSicaklik)
                sldoc.SetCellValue(idx, 3, myDataList(i).OrtamSicaklik)
                sldoc.SetCellValue(idx, 4, myDataList(i).OrtamNem)

            Next
            sldoc.SaveAs(_svdlg.FileName)
            ' The saved path is handed to Process.Start so the new workbook is opened.
            System.Diagnostics.Process.Start(_svdlg.FileName)

        End If
    End Sub

    Private Sub vbtngunlukolarak_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles vbtngunlukolarak.MouseLeftButtonUp
        Dim _svdlg As New SaveFileDialog
        _svdlg.Filter = "Excel File|*.xlsx"
        _svdlg.FileName = Now.ToShortDateString.Replace(".", "_") & ".xlsx"
        If _svdlg.ShowDialog = True Then
            Dim gunluk As New Dictionary(Of String, vDataType)
            ' The number of readings of each day, which its sums are divided by when written.
            Dim adet As New Dictionary(Of String, Integer)

            For i As Integer = 0 To myDataList.Count - 1
                Dim data As New vDataType
                ' The key is the culture's short-date string, so readings taken at any time on the
                ' same day fall into one group.
                If gunluk.TryGetValue(myDataList(i).Tarih.ToShortDateString, data) Then
                    data.BuzSicaklik += myDataList(i).BuzSicaklik
                    data.OrtamSicaklik += myDataList(i).OrtamSicaklik
                    data.OrtamNem += myDataList(i).OrtamNem
                    adet(myDataList(i).Tarih.ToShortDateString) += 1

                Else
                    ' A copy of the first reading of each day becomes that day's entry, so its Tarih
                    ' is the date written for the row and myDataList is left as it is.
                    gunluk.Add(myDataList(i).Tarih.ToShortDateString, New vDataType With {.Tarih = myDataList(i).Tarih, .BuzSicaklik = myDataList(i).BuzSicaklik, .OrtamSicaklik = myDataList(i).OrtamSicaklik, .OrtamNem = myDataList(i).OrtamNem})
                    adet.Add(myDataList(i).Tarih.ToShortDateString, 1)
                End If
            Next
            Dim sldoc As New SLDocument
            sldoc.SetCellValue(1, 1, "Tarih")
            sldoc.SetCellValue(1, 2, "Buzdolabı Sıcaklığı(C)")
            sldoc.SetCellValue(1, 3, "Ortam Sıcaklığı(C)")
            sldoc.SetCellValue(1, 4, "NEM(%)")
            Dim cnt As Integer = 1

            ' Keys and Values of an unchanged Dictionary enumerate in the same order, so Keys(i)
            ' finds the count that belongs to Values(i).
            For i As Integer = 0 To gunluk.Values.Count - 1
                cnt += 1
                sldoc.SetCellValue(cnt, 1, gunluk.Values(i).Tarih.ToShortDateString)
                ' VB's / divides in floating point. For example, a day with readings 4 and 5 sums
                ' to 9 with a count of 2, and is written as 4.5.
                sldoc.SetCellValue(cnt, 2, gunluk.Values(i).BuzSicaklik / adet(gunluk.Keys(i)))
                sldoc.SetCellValue(cnt, 3, gunluk.Values(i).OrtamSicaklik / adet(gunluk.Keys(i)))
                sldoc.SetCellValue(cnt, 4, gunluk.Values(i).OrtamNem / adet(gunluk.Keys(i)))
            Next
            sldoc.SaveAs(_svdlg.FileName)
            System.Diagnostics.Process.Start(_svdlg.FileName)
        End If
    End Sub
End Class
