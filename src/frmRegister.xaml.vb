Imports System.Windows

Partial Public Class frmRegister

    Private Sub btnRegister_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRegister.Click
        ' Register.Activate checks the typed names and key; only success closes the window,
        ' otherwise it stays open for another try.
        If ffmpeg.Register.Activate(txtFirstName.Text, txtLastName.Text, txtKey.Text) Then
            Me.Close()
        Else
            MessageBox.Show("The registration key is not valid.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Warning)
        End If
    End Sub
End Class
