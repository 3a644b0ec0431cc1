Imports System.Windows

Partial Public Class Application

    ''' <summary>
    ''' The start arguments: the key is the argument as typed, the value the argument without its
    ''' leading "/", so "/Installer" gives "Installer".
    ''' </summary>
    Public Shared CommandLineArgs As New Hashtable

    Private Sub Application_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup
        For Each arg As String In e.Args
            CommandLineArgs(arg) = arg.TrimStart("/"c)
        Next
        ' /List opens the list of videos instead of the single-file window.
        If CommandLineArgs.ContainsKey("/List") Then
            StartupUri = New Uri("Window2.xaml", UriKind.Relative)
        End If
    End Sub

    Public Shared Sub DoEvents()
        System.Windows.Forms.Application.DoEvents()
    End Sub
End Class
