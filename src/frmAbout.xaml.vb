Imports System.Windows


Public Class frmAbout

    Private Sub Image1_ImageFailed(sender As Object, e As ExceptionRoutedEventArgs)

    End Sub


    ''' <summary>
    ''' Cancelling the close and hiding keeps this instance reusable, so it can be shown again;
    ''' btnkapat ends up here through Close().
    ''' </summary>
    Private Sub frmAbout_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Me.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' The text is reloaded from settings on every Loaded.
    ''' </summary>
    Private Sub frmAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.txticerik.Text = My.Settings.frmAboutContent
    End Sub

    Private Sub btnkapat_Click(sender As Object, e As RoutedEventArgs) Handles btnkapat.Click
        Me.Close()
    End Sub

    Private Sub lblwebsayfasi_PreviewMouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles lblwebsayfasi.PreviewMouseLeftButtonUp
        Process.Start("http://www.vendor.example/PageOpen.aspx?no=Sayfa_Yaz%C4%B1l%C4%B1mlar_HidroServer")
    End Sub
End Class
