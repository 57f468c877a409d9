' A Label that acts as a clickable link or toggle, depending on Mode. Hovering, or being checked,
' adds a soft drop-shadow glow in BlurColor and switches Foreground to MouseOnColor; otherwise the
' Foreground captured at first Loaded returns. In CheckedButton mode, checking one button unchecks
' every other checked CheckedButton in the same parent panel, while RadioButton mode toggles on
' click without touching siblings. Link and LinkNoBrush never change Checked and differ only in
' whether the glow stays after the mouse leaves.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class vLinkButton
    Inherits Label
    ''' <summary>
    ''' False until the first Loaded; before that, Checked changes only store the state, because
    ''' ilkforeground has not been captured yet.
    ''' </summary>
    Private yuklendi As Boolean = False
    Public Property BlurColor As Color
        Get
            Return m_BlurColor
        End Get
        Set(ByVal value As Color)
            m_BlurColor = value
        End Set
    End Property
    Private m_BlurColor As Color
    Public Property Mode As LinkButtonType
        Get
            Return m_Mode
        End Get
        Set(ByVal value As LinkButtonType)
            m_Mode = value
        End Set
    End Property
    Private m_Mode As LinkButtonType


    ''' <summary>
    ''' Raw access to the checked state, with no sibling sweep, refresh or event, unlike Checked.
    ''' </summary>
    Public Property _checked() As Boolean
        Set(ByVal value As Boolean)
            m__checked = value
        End Set
        Get
            Return m__checked
        End Get
    End Property
    Private m__checked As Boolean
    Public Property Checked() As Boolean
        Set(ByVal value As Boolean)

            ' CheckedButton mode acts only on a real change and unchecks sibling CheckedButtons
            ' before storing the new state. In Link or LinkNoBrush mode neither branch runs, so
            ' assignments are ignored.
            If _checked <> value And Mode = LinkButtonType.CheckedButton Then
                buttonlarıyenile()
                _checked = value
                If yuklendi Then _refresh()
                RaiseEvent CheckedChanged(Me, _checked)
            End If
            ' In RadioButton mode, every assignment raises CheckedChanged, and refreshes once
            ' loaded, even when the value is unchanged.
            If Mode = LinkButtonType.RadioButton Then
                _checked = value
                If yuklendi Then _refresh()
                RaiseEvent CheckedChanged(Me, _checked)
            End If
        End Set
        Get
            Return _checked
        End Get
    End Property

    Public Event CheckedChanged(ByVal sender As Object, ByVal e As Boolean)

    Public Property MouseOnColor() As Brush
        Set(ByVal value As Brush)
            m_MouseOnColor = value
        End Set
        Get
            Return m_MouseOnColor
        End Get
    End Property
    Private m_MouseOnColor As Brush


    Friend Sub _refresh()
        If Checked Then
            backgrounddegis(True)
        Else
            backgrounddegis(False)
        End If
    End Sub
    Friend Sub buttonlarıyenile()

        ' Only siblings in a panel, such as a Grid or a StackPanel, are swept; a button with no
        ' panel parent yet has none.
        If Not TypeOf Me.Parent Is Panel Then Exit Sub
        For Each cn As UIElement In CType(Me.Parent, Panel).Children
            If TypeOf cn Is vLinkButton Then
                Dim lnkbt As vLinkButton = cn
                If Not lnkbt Is Me Then
                    ' Unchecking through Checked rather than _checked makes each sibling refresh
                    ' its look and raise its own CheckedChanged.
                    If lnkbt.Checked And lnkbt.Mode = LinkButtonType.CheckedButton Then lnkbt.Checked = False

                Else
                End If
            End If
        Next cn

    End Sub


    Public Enum LinkButtonType
        CheckedButton = 0
        RadioButton = 1
        Link = 2
        LinkNoBrush = 3
    End Enum


    ''' <summary>
    ''' Foreground as it was at first Loaded; turning the glow off restores this brush.
    ''' </summary>
    Private ilkforeground As Brush
    Private efect As New System.Windows.Media.Effects.DropShadowEffect
    Private Sub vLinkButton_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The flag keeps the original Foreground from being captured again if Loaded fires more
        ' than once. Until then Checked only stores its value, and this shows it.
        If yuklendi = False Then
            Cursor = Windows.Input.Cursors.Hand
            ilkforeground = Foreground

            _refresh()
            yuklendi = True
        End If
    End Sub
    Private Sub vLinkButton_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        backgrounddegis(True)
    End Sub
    ''' <summary>
    ''' True applies the glow and hover colour. In Link mode the glow stays even when off.
    ''' </summary>
    Public Sub backgrounddegis(ByVal bl As Boolean)
        If bl Then
            efect.BlurRadius = 7
            efect.ShadowDepth = 0
            efect.Direction = 0
            efect.Color = BlurColor
            efect.Opacity = 0.5
            Me.Effect = efect
            Me.Foreground = MouseOnColor
        ElseIf Mode = LinkButtonType.Link Then
            efect.BlurRadius = 7
            efect.ShadowDepth = 0
            efect.Direction = 0
            efect.Color = BlurColor
            efect.Opacity = 0.5
            Me.Effect = efect
            Me.Foreground = ilkforeground
        Else
            Me.Effect = Nothing
            Me.Foreground = ilkforeground
        End If
    End Sub
    ''' <summary>
    ''' A checked button keeps its hover look after the mouse leaves.
    ''' </summary>
    Private Sub vLinkButton_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        If Checked Then
            backgrounddegis(True)
        Else
            backgrounddegis(False)
        End If
    End Sub
    ''' <summary>
    ''' The sweep runs in every mode, even Link, yet touches only CheckedButton siblings; in
    ''' CheckedButton mode the Checked setter sweeps a second time. Clicking a checked button
    ''' unchecks it in both toggle modes.
    ''' </summary>
    Private Sub vLinkButton_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        buttonlarıyenile()
        If Mode = LinkButtonType.CheckedButton Then
            Checked = Not Checked
        ElseIf Mode = LinkButtonType.RadioButton Then
            Checked = Not Checked
        End If
    End Sub
End Class
