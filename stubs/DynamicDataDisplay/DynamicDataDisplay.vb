' Stand-in for the DynamicDataDisplay chart library, which no package registry serves. It holds
' only what BrabeZo uses and keeps what it is handed; it draws nothing.
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media
Imports Microsoft.Research.DynamicDataDisplay.Charts

<Assembly: XmlnsDefinition("http://research.microsoft.com/DynamicDataDisplay/1.0", "Microsoft.Research.DynamicDataDisplay")>
<Assembly: XmlnsDefinition("http://research.microsoft.com/DynamicDataDisplay/1.0", "Microsoft.Research.DynamicDataDisplay.Charts")>
<Assembly: XmlnsDefinition("http://research.microsoft.com/DynamicDataDisplay/1.0", "Microsoft.Research.DynamicDataDisplay.DataSources")>

Namespace Microsoft.Research.DynamicDataDisplay

    <ContentProperty("Children")>
    Public Class ChartPlotter
        Inherits Control

        Public ReadOnly Property Children As New List(Of Object)
        Public Property HorizontalAxis As HorizontalDateTimeAxis

        ''' <summary>
        ''' Only stores a LineGraph in Children, and nothing is drawn, unlike the library, which
        ''' renders the line.
        ''' </summary>
        Public Function AddLineGraph(source As Object, color As Color, thickness As Double, description As String) As LineGraph
            Dim graph As New LineGraph With {.DataSource = source, .Color = color, .Thickness = thickness, .Description = description}
            Children.Add(graph)
            Return graph
        End Function

        ''' <summary>
        ''' An empty body, so nothing is rescaled here, unlike the library's FitToView, which fits
        ''' the visible area to the plotted data.
        ''' </summary>
        Public Sub FitToView()
        End Sub
    End Class

    Public Class LineGraph
        Public Property DataSource As Object
        Public Property Color As Color
        Public Property Thickness As Double
        Public Property Description As String
    End Class

End Namespace

Namespace Microsoft.Research.DynamicDataDisplay.Charts

    Public Class HorizontalDateTimeAxis
        Inherits Control

        ''' <summary>
        ''' A date becomes its number of days, so dates keep their order on the axis.
        ''' </summary>
        Public Function ConvertToDouble(dt As Date) As Double
            Return dt.Ticks / TimeSpan.TicksPerDay
        End Function
    End Class

    Public Class VerticalAxisTitle
        Inherits ContentControl
    End Class

End Namespace

Namespace Microsoft.Research.DynamicDataDisplay.DataSources

    Public Class EnumerableDataSource(Of T)
        Public ReadOnly Property Data As IEnumerable(Of T)
        Public Property XMapping As Func(Of T, Double)
        Public Property YMapping As Func(Of T, Double)

        Public Sub New(data As IEnumerable(Of T))
            Me.Data = data
        End Sub

        Public Sub SetXMapping(mapping As Func(Of T, Double))
            XMapping = mapping
        End Sub

        Public Sub SetYMapping(mapping As Func(Of T, Double))
            YMapping = mapping
        End Sub

        Public Sub SetXYMapping(xMapping As Func(Of T, Double), yMapping As Func(Of T, Double))
            Me.XMapping = xMapping
            Me.YMapping = yMapping
        End Sub
    End Class

End Namespace
