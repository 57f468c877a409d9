Imports System.Windows


Public Class frmAbout

    Private Sub Image1_ImageFailed(sender As Object, e As ExceptionRoutedEventArgs)

    End Sub


    ''' <summary>
    ''' Cancelling the close and hiding keeps this instance reusable, so it can be shown again;
    ''' Button1 ends up here through Close().
    ''' </summary>
    Private Sub frmAbout_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Me.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' The text is reloaded from settings on every Loaded.
    ''' </summary>
    Private Sub frmAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.TextBox1.Text = My.Settings.frmAboutContent
    End Sub

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    Private Sub Label3_PreviewMouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Label3.PreviewMouseLeftButtonUp
        Process.Start("http://www.vendor.example/PageOpen.aspx?no=Sayfa_Yaz%C4%B1l%C4%B1mlar_HidroServer")
    End Sub
End Class
