' Stand-in for the maker's registration library, which is not to be had. It keeps the
' installation date that starts the 15-day trial and refuses every registration.
Imports System.IO

Public Class Register

    Private Shared ReadOnly InstallFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "MobileVideoConverter", "install.txt")

    ''' <summary>
    ''' Records today as the installation date; a date already recorded is kept.
    ''' </summary>
    Public Shared Sub Install()
        If File.Exists(InstallFile) Then Exit Sub
        Directory.CreateDirectory(Path.GetDirectoryName(InstallFile))
        File.WriteAllText(InstallFile, Date.Today.ToString("yyyy-MM-dd"))
    End Sub

    ''' <summary>
    ''' Whole days since the installation date, or -1 when none is recorded.
    ''' </summary>
    Public Shared Function GetDays() As Integer
        If Not File.Exists(InstallFile) Then Return -1
        Dim installed As Date = Date.ParseExact(File.ReadAllText(InstallFile).Trim(), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Return (Date.Today - installed).Days
    End Function

    Public Shared Function IsRegistered() As Boolean
        Return False
    End Function

    Public Shared Function Activate(ByVal FirstName As String, ByVal LastName As String, ByVal Key As String) As Boolean
        Return False
    End Function

    Public Shared Function FirstName() As String
        Return ""
    End Function

    Public Shared Function LastName() As String
        Return ""
    End Function
End Class
