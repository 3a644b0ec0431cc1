' Lets the user pick a video, reads its duration and picture size from ffmpeg's stream report, and
' converts it to a 320-pixel-wide MPEG-4 AVI in a chosen folder. ffmpeg.exe must sit next to the
' running program. Browsing for a source fills the shared fields _duration, _width and _height,
' and the convert button must only run after that, because ConvertVideo computes the output size,
' padding and progress range from them. The same window also shows trial or registration status
' and gates the convert button on it.
Imports System.Diagnostics
Imports System.IO
Imports Microsoft.win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Media.Animation
''' <summary>
''' Interaction logic for Window1.xaml
''' </summary>
Partial Public Class Window1

    ''' <summary>
    ''' Folder of the running executable, used to locate ffmpeg.exe beside it.
    ''' </summary>
    Private StartPath As String = System.IO.Path.GetDirectoryName(System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName)

    ' File properties
    ' ----------------
    Private _width As Integer, _height As Integer
    ''' <summary>
    ''' After a successful browse, _duration holds text like "00:01:23.45" and _video holds the size
    ''' token like "640x480,".
    ''' </summary>
    Private _duration As String, _video As String

    Private Sub btnConvert_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnConvert.Click


        ' Check if resulting file already exists
        ' --------------------------------------
        Dim fi As New FileInfo(txtSource.Text), fo As FileInfo
        Dim FileName As String = fi.Name
        ' ConvertVideo rebuilds this same target name (source name with .avi in the target
        ' folder), so the two must stay in step.
        FileName = txtTarget.Text & "\" & System.IO.Path.ChangeExtension(FileName, ".avi")
        fo = New FileInfo(FileName)
        ' The comparison ignores case, so a source already named .avi inside the target folder is
        ' refused rather than overwritten while ffmpeg reads it.
        If String.Compare(fo.FullName, fi.FullName, True) = 0 Then
            MessageBox.Show("The resulting file would replace the source file. Choose another target folder.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If
        ' The conversion passes -y to ffmpeg, which overwrites silently, so this prompt is the
        ' only guard, and its default answer is No.
        If fo.Exists Then
            If MessageBox.Show("Resulting file already exists. Overwrite?", Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                Exit Sub
            End If
        End If


        ' ConvertVideo pumps messages while it runs, so these buttons must be off or a second
        ' click could start another conversion or close the window mid-run.
        btnBrowseSource.IsEnabled = False
        btnBrowseTarget.IsEnabled = False
        btnConvert.IsEnabled = False
        btnClose.IsEnabled = False

        Dim Converted As Boolean = ConvertVideo()

        ' Reset only after the run, so the bar shows the final position until the buttons come
        ' back.
        ProgressBar1.Value = 0

        btnBrowseSource.IsEnabled = True
        btnBrowseTarget.IsEnabled = True
        btnConvert.IsEnabled = True
        btnClose.IsEnabled = True

        If Converted Then
            MessageBox.Show("Convert finished", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            MessageBox.Show("Convert failed", Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If

        ' ffmpeg -y -i sourve.avi -padtop <sizetop> -padbottom <sizebottom> -padcolor 000000 -vcodec mpeg4 -s 320x<height> -aspect 4:3 target.avi


    End Sub

    Private Sub btnBrowseSource_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBrowseSource.Click
        Dim fDialog As New Microsoft.Win32.OpenFileDialog
        fDialog.Filter = "All Video Files|*.avi;*.dv;*.flv;*.gif;*.mov;*.mp4;*.m4a;*.3gp;*.3g2;*.mpeg;*.wav;*.rm|All Files|*.*"
        If fDialog.ShowDialog() Then
            txtSource.Text = fDialog.FileName

            Dim AllSpecs As String
            AllSpecs = getAllSpecs(fDialog.FileName)
            Debug.WriteLine("====================================")
            Debug.WriteLine(AllSpecs)

            ' Each line is trimmed below, which removes any stray line-break characters left by
            ' the split.
            Dim lines As String() = AllSpecs.Split(vbCrLf)
            ' Cleared first so values from a previously chosen file cannot survive a scan that
            ' finds nothing. If several lines match, the last one wins.
            _duration = Nothing
            _video = Nothing
            For i As Integer = 0 To lines.Length - 1
                If lines(i).Contains("Duration:") Then _duration = lines(i).Trim
                If lines(i).Contains("Video:") Then
                    _video = lines(i).Trim
                    Debug.WriteLine("---------------> " & _video)

                End If
            Next
            ' A file with no duration or no video stream, such as an audio file, cannot be converted.
            If _duration Is Nothing Or _video Is Nothing Then
                MessageBox.Show("No video was found in " & fDialog.FileName & ".", Me.Title, MessageBoxButton.OK, MessageBoxImage.Warning)
                txtSource.Text = ""
                btnConvert.IsEnabled = False
                Exit Sub
            End If
            Dim DurationTokens As String() = _duration.Split(" ")
            ' After trimming, token 0 is "Duration:", and token 1 is like "00:01:23.45," with a
            ' trailing comma that is cut off, giving "00:01:23.45".
            _duration = DurationTokens(1).Substring(0, DurationTokens(1).Length - 1)

            Dim VideoTokens As String() = _video.Split(" ")
            ' The space-separated token of the Video line that reads like "640x480," is taken as the
            ' picture size; the comma is stripped when the height is parsed.
            _video = Array.Find(VideoTokens, Function(s) System.Text.RegularExpressions.Regex.IsMatch(s, "^\d+x\d+,?$"))

            ' "640x480," splits into "640" and "480,", and the comma is removed before the height
            ' is parsed.
            Dim resol As String() = _video.Split("x")
            Debug.WriteLine("---------------> " & _video)

            _width = Convert.ToInt32(resol(0))
            _height = Convert.ToInt32(resol(1).Replace(",", ""))
            Debug.WriteLine("Original file properties ")
            Debug.WriteLine("Duration: " & _duration)
            Debug.WriteLine("Width: " & _width.ToString)
            Debug.WriteLine("Height: " & _height.ToString)
            Debug.WriteLine("====================================")

        End If
        ' Runs whether or not the dialog was accepted, so the convert button reflects the current
        ' fields.
        CheckFields()
    End Sub

    Private Sub btnBrowseTarget_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBrowseTarget.Click
        Dim fDialog As New System.Windows.Forms.FolderBrowserDialog
        If CBool(fDialog.ShowDialog) And fDialog.SelectedPath <> "" Then
            txtTarget.Text = fDialog.SelectedPath
        End If
        CheckFields()
    End Sub
#Region "FFMPEG STUFF"
    ''' <summary>
    ''' Running ffmpeg with only -i makes it print the container and stream report to standard
    ''' error. ReadToEnd blocks until that stream closes, and any process still alive afterwards is
    ''' killed.
    ''' </summary>
    Private Function getAllSpecs(ByVal FileName As String) As String
        Dim myProcess As New Process()
        myProcess.StartInfo.FileName = StartPath + "\ffmpeg.exe"
        myProcess.StartInfo.Arguments = "-i " + """" + FileName + """"
        myProcess.StartInfo.UseShellExecute = False
        myProcess.StartInfo.CreateNoWindow = True
        myProcess.StartInfo.RedirectStandardError = True
        myProcess.Start()
        Dim str As String
        Dim sr As StreamReader = myProcess.StandardError
        str = sr.ReadToEnd()
        If Not myProcess.HasExited Then
            myProcess.Kill()
        End If

        sr.Close()
        myProcess.Close()

        Return str
    End Function

    ''' <summary>
    ''' Requires _duration, _width and _height from a successful source browse. For example, a
    ''' duration of "00:01:23.45" sets the progress maximum to 83.45.
    ''' </summary>
    Private Function ConvertVideo() As Boolean
        ProgressBar1.Maximum = GetSeconds(_duration)
        Dim sr As StreamReader


        'Create a new process that will launch FFMPEG, giving it its
        'parameters so that it converts our file
        Dim fi As New FileInfo(txtSource.Text)
        Dim FileName As String = fi.Name
        FileName = System.IO.Path.ChangeExtension(FileName, ".avi")

        Dim myProcess As New Process()
        myProcess.StartInfo.FileName = StartPath + "\ffmpeg.exe"


        Dim PadSize As Integer = 0
        ' Scales the height to a width of 320 while keeping the aspect. For example, 720x400 gives
        ' Int(177.77) = 177.
        Dim t_height As Integer = Int(320 / _width * _height)



        ' The height should be even
        If t_height / 2 <> t_height \ 2 Then
            ' Real division and integer division differ only for odd numbers, so 177 becomes 178.
            t_height += 1
        End If

        ' If t_height is smaller than maximum height (240) we
        ' need to add padding
        ' -------------------------------------------------------------

        ' Result: Padding size
        If t_height < 240 Then
            ' Centres the picture in a 240-high frame. For example, (240 - 178) / 2 gives PadSize
            ' 31, and a 640x480 source gives 240 with no padding.
            PadSize = Int((240 - t_height) / 2)
        End If

        Dim PadTop As Integer = PadSize
        Dim PadBottom As Integer = PadSize

        ' If the padding is not even, make both sides even
        ' --------------------------------------------------
        If PadSize / 2 <> PadSize \ 2 Then
            ' An odd pad is split unevenly but keeps the total: 31 gives top 30 and bottom 32, so
            ' 178 + 62 = 240.
            PadTop = PadSize - 1
            PadBottom = PadSize + 1
        End If

        myProcess.StartInfo.Arguments = "-y -i " + """" + txtSource.Text + """" + " -padtop " & PadTop.ToString & " -padbottom " & PadBottom.ToString & " -padcolor 000000 -vcodec mpeg4 -s 320x" & t_height.ToString & " -aspect 4:3 """ + txtTarget.Text + "\" + FileName + """"

        myProcess.StartInfo.UseShellExecute = False
        myProcess.StartInfo.CreateNoWindow = True
        myProcess.StartInfo.RedirectStandardError = True
        ' Standard error is read line by line below, both for progress and so ffmpeg does not
        ' stall on a full pipe.
        myProcess.Start()

        sr = myProcess.StandardError
        'As long as we haven't come to the end of FFMPEG's
        'on-screen feedback, continue our loop.
        While Not sr.EndOfStream
            'Allow our window to stay responsive
            System.Windows.Forms.Application.DoEvents()

            'Read a single line of output from FFMPEG
            Dim Line As String = sr.ReadLine()

            'If the line contains "time=" then that is our current progress
            If Line.Contains("time=") Then
                Dim Index As Integer = Line.IndexOf("time=")
                Dim End1 As Integer = Line.Substring(Index).IndexOf("bitrate=")
                ' End1 is measured from Index and stops one character before "bitrate=". A line
                ' like "time=12.34 bitrate=..." gives "12.34", and Val turns that into 12.34
                ' seconds on the bar.
                Dim Time As String = Line.Substring(Index, End1 - 1).Replace("time=", "")
                ProgressBar1.Value = Val(Time)
            End If
        End While



        'Wait for our video to be done; ffmpeg exits with 0 only when the conversion succeeded
        myProcess.WaitForExit()
        ' Captured before Close, which releases the process handle.
        Dim Succeeded As Boolean = myProcess.ExitCode = 0
        myProcess.Close()
        Return Succeeded
    End Function

    ''' <summary>
    ''' Expects at least three colon-separated parts, and Val reads each leading number. For
    ''' example, "01:02:03.5" gives 3600 + 120 + 3.5 = 3723.5.
    ''' </summary>
    Private Function GetSeconds(ByVal t As String) As Double
        Dim p As String() = t.Split(":")
        Dim Hours As Double = Val(p(0)) * 60 * 60
        Dim Minutes As Double = Val(p(1)) * 60
        Dim Seconds As Double = Val(p(2))

        Return Hours + Minutes + Seconds
    End Function

#End Region

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Only ever enables the convert button and never disables it. In trial mode, GetDays must fall
    ''' between 0 and 15 inclusive.
    ''' </summary>
    Private Sub CheckFields()
        If txtSource.Text <> "" And txtTarget.Text <> "" Then
            If Not ffmpeg.Register.IsRegistered Then
                Dim days As Integer = ffmpeg.Register.GetDays
                If days <= 15 And days >= 0 Then
                    btnConvert.IsEnabled = True
                End If
            Else
                btnConvert.IsEnabled = True
            End If
        End If
    End Sub

    Private Sub ntnAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ntnAbout.Click
        Dim fabout As New frmAbout
        fabout.ShowDialog()
    End Sub

    Private Sub btnRegister_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRegister.Click
        Dim frm As New frmRegister
        frm.ShowDialog()
        ' Refreshes the labels right away so a successful registration hides the purchase and
        ' register buttons.
        CheckRegister()
    End Sub

    Private Sub btnBuyNow_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBuyNow.Click
        ' Opens the purchase page with the browser executable named here.
        Process.Start("IExplore.exe", "http://vendor.example/products/mobilevideoconverter/purchase.aspx")
    End Sub
    Private Sub CheckRegister()
        If ffmpeg.Register.IsRegistered Then
            btnBuyNow.Visibility = Windows.Visibility.Hidden
            btnRegister.Visibility = Windows.Visibility.Hidden
            Label5.Content = "This copy registered:"
            Label6.Content = ffmpeg.Register.FirstName
            Label7.Content = ffmpeg.Register.LastName
        Else
            Dim days As Integer = ffmpeg.Register.GetDays
            If days <= 15 And days >= 0 Then
                ' For example, GetDays returning 4 shows "Remains 11 day from 15 days."
                Label7.Content = "Remains " & (15 - days).ToString & " day from 15 days."
            Else
                Label7.Content = "The trial period is finished!"
            End If
        End If
    End Sub

    Private Sub Window1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Runs whenever the window regains focus, including after the about and register dialogs
        ' close.
        CheckRegister()
    End Sub

    Private Sub Window1_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' When started with the installer argument, it calls Install and closes without the window
        ' being used.
        If Application.CommandLineArgs("/Installer") = "Installer" Then
            ffmpeg.Register.Install()
            Me.Close()
        End If
    End Sub
End Class
