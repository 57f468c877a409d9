' A WPF user control that shows progress as a fill whose width is the value's share of the
' control's width. Setting ProgressValue clamps it into the MinValue to MaxValue range, raises
' ProgressValueChanged and resizes the fill through refreshboyutlar. refreshboyutlar also runs on
' Loaded, once a rendered width exists. Changing MinValue or MaxValue neither clamps nor redraws,
' so set the range before the value.
Imports System.Windows
Imports System.Windows.Controls

Public Class uc_ProgressBar

    Public Event ProgressValueChanged(ByVal sender As Object, ByVal e As EventArgs)

    Private _prgvalue As Double = 0.0
    Private _maxvalue As Double = 1.0
    Private _minvalue As Double = 0.0

    Public Property ProgressValue() As Double
        Get
            Return _prgvalue
        End Get
        Set(ByVal value As Double)
            ' With range 0 to 1, setting 1.5 stores 1 and setting -0.2 stores 0.
            If value > _maxvalue Then
                _prgvalue = _maxvalue
            Else
                If value < _minvalue Then
                    _prgvalue = _minvalue
                Else
                    _prgvalue = value
                End If
            End If

            RaiseEvent ProgressValueChanged(Me, Nothing)
            refreshboyutlar()
        End Set
    End Property
    Public Sub refreshboyutlar()
        Try
            ' The fill is sized from the rendered width. For example, ActualWidth 200 with range 0
            ' to 1 and value 0.5 gives a 100-wide fill. The value counts from MinValue.
            Dim birre As Double = ActualWidth / (MaxValue - MinValue)
            Dim rg As Double = birre * (_prgvalue - MinValue)
            ProgressGrid.Width = rg
            ProgressGrid.Background = Foreground
        Catch ex As Exception
            ' If sizing from ActualWidth throws, the same sum is redone with the declared Width.
            Dim birreg As Double = Width / (MaxValue - MinValue)
            Dim rg As Double = birreg * (_prgvalue - MinValue)
            ProgressGrid.Width = rg
            ProgressGrid.Background = Foreground
        End Try
    End Sub

    Public Property MaxValue() As Double
        Get
            Return _maxvalue
        End Get
        Set(ByVal value As Double)
            ' The current value is not re-clamped here; it comes into range only at the next
            ' ProgressValue assignment.
            _maxvalue = value
        End Set
    End Property

    Public Property MinValue() As Double
        Get
            Return _minvalue
        End Get
        Set(ByVal value As Double)
            _minvalue = value
        End Set
    End Property

    Public Sub New()

        ' Bu çağrı tasarımcı için gereklidir.
        InitializeComponent()

    End Sub

    Private Sub uc_ProgressBar_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        refreshboyutlar()
    End Sub
End Class
