' Implements a selectable item that shows an image and a text label, with colour-animated hover
' feedback. The constructor stores colour defaults, loads the XAML, then writes the four colours
' into the mousein and mouseout storyboard keyframes. Setting Selected redraws a glow and a tinted
' background from ForeGroundColorOne. Colours changed after construction take effect only once
' SetBackGroundColors is called or Selected is set again.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Media.Effects
Imports System.IO
Imports System.Windows.Resources
Public Class ExplorerViewerThinItem
    ''' <summary>
    ''' One shadow effect instance is reused for every selection, and only its properties are
    ''' rewritten.
    ''' </summary>
    Dim efect As New DropShadowEffect

    ''' <summary>
    ''' When selected, the label gets a soft glow and the background takes ForeGroundColorOne at
    ''' alpha 100 of 255, about 39 percent opacity. When deselected, the background keeps the same
    ''' RGB at alpha 0, which is fully transparent.
    ''' </summary>
    Public Sub secildiyenile()
        If _selected = True Then
            efect.BlurRadius = 7
            efect.ShadowDepth = 0
            efect.Direction = 0
            efect.Color = ForeGroundColorOne
            efect.Opacity = 0.5


            Label1.Effect = efect
            Me.Background = New SolidColorBrush(Color.FromArgb(100, ForeGroundColorOne.R, ForeGroundColorOne.G, ForeGroundColorOne.B))
        Else
            Me.Background = New SolidColorBrush(Color.FromArgb(0, ForeGroundColorOne.R, ForeGroundColorOne.G, ForeGroundColorOne.B))
            Label1.Effect = Nothing
        End If

        Label1.UpdateLayout()
    End Sub


    Dim _selected As Boolean
    Public Property Selected As Boolean
        Get
            Return Me._selected
        End Get
        Set(value As Boolean)

            Me._selected = value
            secildiyenile()

        End Set
    End Property


    Public Property Text As String
        Get
            Return CStr(Label1.Content)
        End Get
        Set(ByVal value As String)
            Label1.Content = value
        End Set
    End Property


    Public Property Image As System.Windows.Media.ImageSource
        Get
            Return Image1.Source
        End Get
        Set(ByVal value As System.Windows.Media.ImageSource)
            Image1.Source = value
        End Set
    End Property
    Public bck As Color = Color.FromArgb(0, 0, 0, 0)
    ''' <summary>
    ''' Each storyboard must hold two colour animations, child 0 for the foreground and child 1 for
    ''' the background, each with at least two keyframes; mouseout runs the same pairs in reverse.
    ''' With the defaults, hovering fades the background from transparent to black at alpha 150 and
    ''' the text from black to white.
    ''' </summary>
    Public Sub SetBackGroundColors()
        Dim stb As Media.Animation.Storyboard
        Dim renkanimasyonu As Media.Animation.ColorAnimationUsingKeyFrames
        stb = Me.Resources("mousein")
        renkanimasyonu = stb.Children(1)
        anagrid.Background = New SolidColorBrush(BackGroundColorOne)
        Label1.Foreground = New SolidColorBrush(ForeGroundColorOne)
        renkanimasyonu.KeyFrames(0).Value = BackGroundColorOne
        renkanimasyonu.KeyFrames(1).Value = BackGroundColorTwo
        renkanimasyonu = stb.Children(0)
        renkanimasyonu.KeyFrames(0).Value = ForeGroundColorOne
        renkanimasyonu.KeyFrames(1).Value = ForeGroundColorTwo
        stb = Me.Resources("mouseout")
        renkanimasyonu = stb.Children(1)
        renkanimasyonu.KeyFrames(0).Value = BackGroundColorTwo
        renkanimasyonu.KeyFrames(1).Value = BackGroundColorOne
        renkanimasyonu = stb.Children(0)
        renkanimasyonu.KeyFrames(0).Value = ForeGroundColorTwo
        renkanimasyonu.KeyFrames(1).Value = ForeGroundColorOne

    End Sub
    Public Property BackGroundColorOne As System.Windows.Media.Color
    Public Property BackGroundColorTwo As System.Windows.Media.Color
    Public Property ForeGroundColorOne As System.Windows.Media.Color
    Public Property ForeGroundColorTwo As System.Windows.Media.Color

    Public Property Path As String
    ''' <summary>
    ''' Colour defaults are set before InitializeComponent, and SetBackGroundColors runs after it,
    ''' because the storyboards, anagrid and Label1 exist only once the XAML is loaded.
    ''' </summary>
    Public Sub New(ByVal _path As String, ByVal _text As String, ByVal _image As System.Windows.Media.ImageSource)
        Me.BackGroundColorOne = Color.FromArgb(0, 0, 0, 0)


        Me.BackGroundColorTwo = Color.FromArgb(150, 0, 0, 0)


        Me.ForeGroundColorOne = Colors.Black


        Me.ForeGroundColorTwo = Colors.White

        InitializeComponent()
        Path = _path
        Text = _text
        Image = _image
        SetBackGroundColors()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    
    Private Sub Label1_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Label1.MouseLeftButtonDown

        If Keyboard.Modifiers = ModifierKeys.Control Then
            Exit Sub
        End If

    End Sub

End Class
