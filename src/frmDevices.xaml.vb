' Each left-button release on this element shows a new, non-modal frmAddDevices window.
Imports System.Windows.Input

Public Class frmDevices


    Private Sub vLinkButton_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim frm As New frmAddDevices
        frm.Show()


    End Sub
End Class
