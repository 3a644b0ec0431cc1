' Draws one row of the list, showing a header, description and icon, and keeps the source video's
' width, height, duration and Video line for the converter. It also draws a progress bar across
' its header rectangle. The parent list sets the properties when adding the row, calls Progress
' and SetError during conversion, and toggles the delete button around a run. Deleting removes the
' row from its parent StackPanel and then raises Deleted.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class ListItemControl


    ''' <summary>
    ''' Source values recorded by ListControl when it adds the row and read back when it converts.
    ''' </summary>
    Private _width As Integer = 0
    Private _height As Integer = 0
    Private _duration As String = ""
    Private _video As String = ""

    Public Event Deleted()

#Region "Properties"

    Public Property VideoWidth() As Integer
        Get
            Return _width
        End Get
        Set(ByVal value As Integer)
            _width = value
        End Set
    End Property

    Public Property VideoHeight() As Integer
        Get
            Return _height
        End Get
        Set(ByVal value As Integer)
            _height = value
        End Set
    End Property

    Public Property VideoDuration() As String
        Get
            Return _duration
        End Get
        Set(ByVal value As String)
            _duration = value
        End Set
    End Property

    Public Property Video() As String
        Get
            Return _video
        End Get
        Set(ByVal value As String)
            _video = value
        End Set
    End Property

    Public Property Header() As String
        Get
            Return lblHeader.Content
        End Get
        Set(ByVal value As String)
            lblHeader.Content = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return lblDescription.Content
        End Get
        Set(ByVal value As String)
            lblDescription.Content = value
        End Set
    End Property

    Public Property Icon() As ImageSource
        Get
            Return Image1.Source
        End Get
        Set(ByVal value As ImageSource)
            Image1.Source = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Fixes the row height to the header rectangle's height once the control loads.
    ''' </summary>
    Private Sub ListItemControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.Height = recHeader.Height
    End Sub

    Private Sub DeleteIt()
        RaiseEvent Deleted()
    End Sub

    ''' <summary>
    ''' Sizes the bar by its right margin. With a header 300 wide, Value 41.7 and Maximum 83.45,
    ''' Int(41.7*300/83.45) = 149, so the margin is 151 and roughly the left half shows filled.
    ''' </summary>
    Public Sub Progress(ByVal Value As Double, ByVal Maximum As Double)
        Dim offset As Integer = recHeader.ActualWidth - Int(Value * recHeader.ActualWidth / Maximum)
        ProgressBar.Margin = New Thickness(0, 0, offset, 0)
        ProgressBar.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Marks failure by turning the bar red and stretching it over the full header.
    ''' </summary>
    Public Sub SetError()
        ProgressBar.Fill = Brushes.Red
        ProgressBar.Margin = New Thickness(0)
        ProgressBar.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Assumes the row sits directly in a StackPanel; it is removed before Deleted is raised so
    ''' handlers see the updated child count.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDelete.Click
        Dim sp As StackPanel = DirectCast(Me.Parent, StackPanel)
        sp.Children.Remove(Me)
        RaiseEvent Deleted()
    End Sub

    Public Sub EnableDelete()
        btnDelete.IsEnabled = True
    End Sub

    Public Sub DisableDelete()
        btnDelete.IsEnabled = False
    End Sub
End Class
