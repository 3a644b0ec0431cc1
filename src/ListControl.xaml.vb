' Lets the user pick video files, probes each one by running ffmpeg.exe from the program's own
' folder, and lists the usable ones as ListItemControl rows in StackPanel1. Probing parses
' ffmpeg's standard error for the Duration and Video lines. The parsed duration, frame size and
' Video line are stored on each row. The convert button then walks the rows in order and runs
' ffmpeg once per row, reading its progress output to move that row's bar. The convert button's
' enabled state is recomputed after adding files, deleting rows and choosing a folder, and
' CheckRegister can override it after adds and folder choice.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ListControl

    ''' <summary>
    ''' Raised whenever a row reports Deleted, before the convert button's state is updated.
    ''' </summary>
    Public Event Reload()

#Region "Properties"

    Public Property Header() As String
        Get
            Return lblHeader.Content
        End Get
        Set(ByVal value As String)
            lblHeader.Content = value
        End Set
    End Property

    Private _ExtendedControl As String
    Private _ShowProgress As Boolean = False

    Public Property Description() As String
        Get
            Return txtDescription.Text
        End Get
        Set(ByVal value As String)
            txtDescription.Text = value
        End Set
    End Property

    Public Sub Clear()
        StackPanel1.Children.Clear()
        Me.InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Header carries the full source path, which btn_Click later passes back to ConvertVideo as
    ''' the file to convert; the Deleted handler lets the list react when the row removes itself.
    ''' </summary>
    Public Sub AddItem(ByVal Header As String, ByVal Description As String, ByVal Width As Integer, ByVal Height As Integer, ByVal Duration As String, ByVal Video As String)
        Dim li As New ListItemControl
        li.Header = Header
        li.Description = Description
        li.Video = Video
        li.VideoDuration = Duration
        li.VideoHeight = Height
        li.VideoWidth = Width
        li.Margin = New Thickness(1)
        AddHandler li.Deleted, AddressOf DeleteItem
        StackPanel1.Children.Add(li)
    End Sub

    ''' <summary>
    ''' Runs after the row has already removed itself from StackPanel1, so Count already reflects
    ''' the deletion; with no rows left, the convert button is disabled.
    ''' </summary>
    Private Sub DeleteItem()
        RaiseEvent Reload()
        If StackPanel1.Children.Count > 0 Then
            btn.IsEnabled = True
        Else

            btn.IsEnabled = False
        End If
    End Sub
#End Region

#Region "Control Events"

    ''' <summary>
    ''' Each selected file is probed and parsed on its own, so a file rejected by the warning does
    ''' not stop the remaining files from being added.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAdd.Click
        Dim OpenDialog As New Microsoft.Win32.OpenFileDialog()
        OpenDialog.Multiselect = True
        OpenDialog.Filter = "All Video Files|*.avi;*.dv;*.flv;*.gif;*.mov;*.mp4;*.m4a;*.3gp;*.3g2;*.mpeg;*.wav;*.rm|All Files|*.*"
        If OpenDialog.ShowDialog = True Then
            Dim OriginalWidth As Integer = 0
            Dim OriginalHeight As Integer = 0
            Dim Duration As String = ""
            Dim VideoSpecs As String = ""
            For file As Integer = 0 To OpenDialog.FileNames.Length - 1
                OriginalWidth = 0
                OriginalHeight = 0
                Duration = ""
                VideoSpecs = ""
                Dim filename As String = OpenDialog.FileNames(file)
                Dim AllSpecs As String = getAllSpecs(filename)
                System.Diagnostics.Debug.WriteLine("====================================")
                System.Diagnostics.Debug.WriteLine(filename)
                System.Diagnostics.Debug.WriteLine(AllSpecs)
                ' Splitting on carriage return can leave a leading line feed on later lines, which
                ' Trim removes; if several lines match, the last one wins.
                For Each line In AllSpecs.Split(Chr(13))
                    If line.Contains("Duration:") Then
                        Duration = line.Trim()
                    End If
                    If line.Contains("Video:") Then
                        VideoSpecs = line.Trim()
                        System.Diagnostics.Debug.WriteLine("---------------> " & VideoSpecs)
                    End If
                Next
                ' A file with no duration or no video stream, such as an audio file, or one that
                ' ffmpeg could not read, is not added.
                If Duration = "" Or VideoSpecs = "" Then
                    MessageBox.Show("No video was found in " & filename & ".", "Mobile Video Converter", System.Windows.MessageBoxButton.OK, MessageBoxImage.Warning)
                    Continue For
                End If

                ' A line like "Duration: 00:01:23.45, start: 0.000000" gives the second
                ' space-separated token "00:01:23.45,". Dropping its last character removes the
                ' comma, leaving 00:01:23.45.
                Duration = Duration.Split(" ")(1)
                Duration = Duration.Substring(0, Duration.Length - 1)

                ' The frame size is the space-separated token of the Video line that reads like
                ' "640x480,", which gives 640 and 480 once the comma is removed.
                Dim RealVideoSpecs As String = Array.Find(VideoSpecs.Split(" "), Function(s) System.Text.RegularExpressions.Regex.IsMatch(s, "^\d+x\d+,?$"))
                Dim Parts() As String = RealVideoSpecs.Split("x")
                System.Diagnostics.Debug.WriteLine("---------------> " & VideoSpecs)
                OriginalWidth = Convert.ToInt32(Parts(0))
                OriginalHeight = Convert.ToInt32(Parts(1).Replace(",", ""))
                System.Diagnostics.Debug.WriteLine("Original file properties ")
                System.Diagnostics.Debug.WriteLine("Duration: " & Duration)
                System.Diagnostics.Debug.WriteLine("Width: " & OriginalWidth.ToString)
                System.Diagnostics.Debug.WriteLine("Height: " & OriginalHeight.ToString)
                System.Diagnostics.Debug.WriteLine("====================================")
                AddItem(filename, "Duration: " & Duration & ", Width: " & OriginalWidth.ToString & ", Height: " & OriginalHeight.ToString, OriginalWidth, OriginalHeight, Duration, VideoSpecs)
            Next
            ' The button follows whether any rows exist, and CheckRegister may then disable it
            ' again.
            If StackPanel1.Children.Count > 0 Then
                btn.IsEnabled = True
            Else

                btn.IsEnabled = False
            End If
            CheckRegister()
        End If
    End Sub

    ''' <summary>
    ''' Folder of the running executable; ffmpeg.exe is expected there, and this folder also becomes
    ''' the default target on load.
    ''' </summary>
    Private StartPath As String = System.IO.Path.GetDirectoryName _
            (System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName)

    ''' <summary>
    ''' With only an input file, ffmpeg prints the file details to standard error and exits. Any
    ''' exception is swallowed, and an empty string is returned.
    ''' </summary>
    Private Function getAllSpecs(ByVal FileName As String) As String
        Dim p As New System.Diagnostics.Process
        Dim AllSpecs As String = ""
        Try
            p.StartInfo.FileName = StartPath & "\ffmpeg.exe"
            p.StartInfo.Arguments = "-i """ & FileName & """"
            p.StartInfo.UseShellExecute = False
            p.StartInfo.CreateNoWindow = True
            p.StartInfo.RedirectStandardError = True
            p.Start()
            Dim oStreamReader As System.IO.StreamReader = p.StandardError
            ' Standard error is read to the end before the exit check, so the captured output is
            ' complete; a process still running afterwards is killed.
            AllSpecs = oStreamReader.ReadToEnd()
            If p.HasExited = False Then
                p.Kill()
            End If
            oStreamReader.Close()
            p.Close()
        Catch
        End Try
        Return AllSpecs
    End Function

    Private Sub btnBrowseTarget_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBrowseTarget.Click
        Dim fdlg As New System.Windows.Forms.FolderBrowserDialog
        ' A chosen folder enables the convert button even when the list is empty; CheckRegister
        ' then applies its own rule.
        If CBool(fdlg.ShowDialog) And fdlg.SelectedPath <> "" Then
            txtTarget.Text = fdlg.SelectedPath
            btn.IsEnabled = True
        End If
        CheckRegister()
    End Sub

    ''' <summary>
    ''' Runs every conversion synchronously in list order with the add, browse, convert and delete
    ''' buttons disabled, and re-enables them all after the last one ends. The DirectCast holds
    ''' because AddItem only adds ListItemControl rows.
    ''' </summary>
    Private Sub btn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn.Click
        btnAdd.IsEnabled = False
        btn.IsEnabled = False
        btnBrowseTarget.IsEnabled = False
        DisableDelete()
        For i = 0 To StackPanel1.Children.Count - 1
            Dim li As ListItemControl = DirectCast(StackPanel1.Children(i), ListItemControl)
            ConvertVideo(li, li.Header, li.VideoWidth, li.VideoHeight, li.VideoDuration, li.Video)
        Next
        MessageBox.Show("Convert finished", "Mobile Video Converter", System.Windows.MessageBoxButton.OK, MessageBoxImage.Information)
        btnAdd.IsEnabled = True
        btn.IsEnabled = True
        btnBrowseTarget.IsEnabled = True
        EnableDelete()
    End Sub

#End Region

#Region "Video Converter"
    Private Sub ConvertVideo(ByRef li As ListItemControl, ByVal FilePath As String, ByVal Width As Integer, ByVal Height As Integer, ByVal Duration As String, ByVal Video As String)

        Dim TotalSeconds As Double = GetSeconds(Duration)
        Dim fi As New System.IO.FileInfo(FilePath)

        Dim p As New System.Diagnostics.Process
        p.StartInfo.FileName = StartPath & "\ffmpeg.exe"
        Dim PadSize As Integer = 0
        Dim PadTop As Integer = 0
        Dim PadBottom As Integer = 0

        ' Scales the frame to 320 wide keeping its ratio, rounds an odd height up to even, then
        ' pads up to 240 rows; heights above 240 get no padding. For 720x400, Int(320/720*400) =
        ' 177, which is odd, so it becomes 178. PadSize = Int(62/2) = 31, also odd, so PadTop is
        ' 30 and PadBottom is 32, totalling 240. A 640x480 source gives exactly 240 and no
        ' padding.
        Dim TargetHeight As Integer = Int(320 / Width * Height)
        If Not TargetHeight / 2 = TargetHeight \ 2 Then
            TargetHeight += 1
        End If
        If TargetHeight < 240 Then
            PadSize = Int((240 - TargetHeight) / 2)
        End If
        PadTop = PadSize
        PadBottom = PadSize
        If Not PadSize / 2 = PadSize \ 2 Then
            PadTop = PadSize - 1
            PadBottom = PadSize + 1
        End If
        ' The output keeps the source name with an .avi extension and goes into the target folder.
        ' The -y option overwrites any existing file, but never the source itself.
        Dim TargetFile As String = fi.Name
        TargetFile = System.IO.Path.ChangeExtension(TargetFile, ".avi")
        If String.Compare(New System.IO.FileInfo(txtTarget.Text & "\" & TargetFile).FullName, fi.FullName, True) = 0 Then
            li.SetError()
            Exit Sub
        End If
        ' Pads are black, the frame is scaled to 320 wide with the computed height, video is
        ' encoded as MPEG-4, and the display aspect is set to 4:3.
        p.StartInfo.Arguments = "-y -i """ + FilePath + """ -padtop " & PadTop & " -padbottom " & PadBottom & " -padcolor 000000 -vcodec mpeg4 -s 320x" & TargetHeight & " -aspect 4:3 """ & txtTarget.Text & "\" & TargetFile & """"
        p.StartInfo.UseShellExecute = False
        p.StartInfo.CreateNoWindow = True
        p.StartInfo.RedirectStandardError = True
        p.Start()
        Dim oStreamReader As System.IO.StreamReader = p.StandardError
        Dim SecondsDone As Double = 0
        ' DoEvents runs before each read so the window can repaint the row's progress bar while
        ' this loop holds the UI thread.
        Do While Not oStreamReader.EndOfStream
            Application.DoEvents()
            Dim line As String = oStreamReader.ReadLine()
            If line.Contains("time=") Then
                ' For a line like "frame=100 ... time=12.34 bitrate=...", po is the offset of
                ' bitrate= measured from time=. The substring of length po-1 is therefore
                ' "time=12.34" without the trailing space, and Val gives 12.34 seconds.
                Dim p1 As Integer = line.IndexOf("time=")
                Dim po As Integer = line.Substring(p1).IndexOf("bitrate=")
                Dim s As String = line.Substring(p1, po - 1).Replace("time=", "")
                li.Progress(Val(s), TotalSeconds)
                SecondsDone = Val(s)
            End If
        Loop

        p.WaitForExit()
        p.Close()

        ' If no time= line was ever parsed, the conversion counts as failed; only an empty output
        ' file is removed, so a nonempty file at that path is kept.
        If SecondsDone = 0 Then
            li.SetError()
            Dim FailedFile As New System.IO.FileInfo(txtTarget.Text & "\" & TargetFile)
            If FailedFile.Exists Then
                If FailedFile.Length = 0 Then
                    FailedFile.Delete()
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Expects h:m:s; for example "00:01:23.45" gives 0*3600 + 1*60 + 23.45 = 83.45 seconds. Fewer
    ''' than three parts raises an index error.
    ''' </summary>
    Private Function GetSeconds(ByVal t As String) As Double
        Dim parts() As String = t.Split(":")
        Dim Hours As Double = Val(parts(0)) * 3600
        Dim Minutes As Double = Val(parts(1)) * 60
        Dim Seconds As Double = (Val(parts(2)))
        Return Hours + Minutes + Seconds
    End Function

#End Region

    Private Sub ListControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        txtTarget.Text = StartPath
    End Sub

    Private Sub DisableDelete()
        For i = 0 To StackPanel1.Children.Count - 1
            Dim li As ListItemControl = DirectCast(StackPanel1.Children(i), ListItemControl)
            li.DisableDelete()
        Next
    End Sub

    Private Sub EnableDelete()
        For i = 0 To StackPanel1.Children.Count - 1
            Dim li As ListItemControl = DirectCast(StackPanel1.Children(i), ListItemControl)
            li.EnableDelete()
        Next
    End Sub

    ''' <summary>
    ''' Acts only when ffmpeg.Register.IsRegistered is false: the convert button is enabled if
    ''' GetDays returns 0 to 15 and disabled otherwise. When registered, the button keeps its
    ''' current state.
    ''' </summary>
    Private Sub CheckRegister()
        Dim days As Integer
        If Not ffmpeg.Register.IsRegistered() Then
            days = ffmpeg.Register.GetDays()
            If days <= 15 And days >= 0 Then
                btn.IsEnabled = True
            Else
                btn.IsEnabled = False
            End If
        End If
    End Sub

End Class
