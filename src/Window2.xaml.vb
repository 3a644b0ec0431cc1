' Shows registration or trial status when the window loads and again after the registration dialog
' closes, hiding the buy and register buttons once the copy is registered. Both paths go through
' CheckRegister, which reads the status from ffmpeg.Register.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation


Partial Public Class Window2

    Private Sub Window2_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
    End Sub

    Private Sub ntnAbout_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ntnAbout.Click
        Dim frm As frmAbout = New frmAbout
        frm.ShowDialog()
    End Sub

    Private Sub btnBuyNow_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnBuyNow.Click
        System.Diagnostics.Process.Start("IExplore.exe", "http://vendor.example/products/mobilevideoconverter/purchase.aspx")
    End Sub

    Private Sub btnRegister_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnRegister.Click
        Dim frm As frmRegister = New frmRegister
        frm.ShowDialog()

        ' Runs only after the modal dialog returns, so a successful registration updates the
        ' labels and buttons at once.
        CheckRegister()
    End Sub

    Private Sub CheckRegister()
        Dim i As Boolean = ffmpeg.Register.IsRegistered()
        If i Then
            btnBuyNow.Visibility = Windows.Visibility.Hidden
            btnRegister.Visibility = Windows.Visibility.Hidden
            Label5.Content = "This copy registered:"
            Label6.Content = ffmpeg.Register.FirstName()
            Label7.Content = ffmpeg.Register.LastName()
        Else
            Dim k As Integer = ffmpeg.Register.GetDays()
            ' The trial counts as active only for 0 to 15 elapsed days; for example, k = 4 shows
            ' 11 days remaining, while 16 or a negative value gives the finished message.
            i = k <= 15 And k >= 0
            If i Then
                Label7.Content = "Remains " + (15 - k).ToString() + " day from 15 days."
            Else
                Label7.Content = "The trial period is finished!"
            End If

        End If


    End Sub

    Private Sub Window2_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        CheckRegister()

    End Sub
End Class
