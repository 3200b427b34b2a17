' Stand-in for the Syncfusion controls (a paid product that is not available here): the chart
' types that the Graph page uses. They only hold what the page sets; the stand-in chart control
' (WebControls.vb) renders plain HTML of it.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports Syncfusion.Drawing

Namespace Syncfusion.Windows.Forms.Chart

    ''' <summary>
    ''' Only Column is defined here, while Syncfusion's ChartSeriesType also has others such as
    ''' Line, Bar and Pie.
    ''' </summary>
    Public Enum ChartSeriesType
        Column
    End Enum
    Public Enum ChartOrientation
        Horizontal
        Vertical
    End Enum
    ''' <summary>
    ''' Only Bottom is defined here, while Syncfusion's ChartDock also has Top, Left and Right.
    ''' </summary>
    Public Enum ChartDock
        Bottom
    End Enum
    Public Enum ChartColorPalette
        Custom
    End Enum
    Public Enum ChartBorderSkinStyle
        Emboss
    End Enum
    Public Enum ChartLabelIntersectAction
        None
        MultipleRows
    End Enum
    Public Enum ChartAxisTickLabelDrawingMode
        None
    End Enum
    Public Enum ChartColumnDrawMode
        ClusteredMode
    End Enum
    Public Enum ChartAxesLayoutMode
        Stacking
    End Enum
    Public Enum ChartAxisEdgeLabelsDrawingMode
        Shift
    End Enum
    Public Enum ChartAxisRangeType
        Auto
    End Enum
    Public Enum ChartValueType
        [Double]
    End Enum
    Public Enum ChartLegendRepresentationType
        Line
    End Enum
    Public Enum ChartBreaksMode
        Manual
    End Enum
    Public Enum ChartBreakLineType
        Straight
    End Enum

    Public Class DoubleRange
        Public Sub New(ByVal start As Double, ByVal [end] As Double)
            Me.Start = start
            Me.End = [end]
        End Sub
        Public ReadOnly Property Start As Double
        Public ReadOnly Property [End] As Double
    End Class

    ''' <summary>The ranges broken out of an axis, kept sorted; overlapping ones are merged.</summary>
    Public Class ChartBreakRanges
        Public Property BreaksMode As ChartBreaksMode
        Public ReadOnly Property Ranges As New List(Of DoubleRange)

        Public Sub Union(ByVal range As DoubleRange)
            Dim lo As Double = Math.Min(range.Start, range.End)
            Dim hi As Double = Math.Max(range.Start, range.End)
            Dim merged As Boolean = True
            While merged
                merged = False
                For i As Integer = 0 To Ranges.Count - 1
                    Dim r As DoubleRange = Ranges(i)
                    If r.Start <= hi AndAlso r.End >= lo Then
                        lo = Math.Min(lo, r.Start)
                        hi = Math.Max(hi, r.End)
                        Ranges.RemoveAt(i)
                        merged = True
                        Exit For
                    End If
                Next
            End While
            Dim at As Integer = 0
            While at < Ranges.Count AndAlso Ranges(at).Start < lo
                at += 1
            End While
            Ranges.Insert(at, New DoubleRange(lo, hi))
        End Sub

        ''' <summary>For example "12000-12001; 14000-14001".</summary>
        Public Overrides Function ToString() As String
            Dim parts As New List(Of String)
            For Each r As DoubleRange In Ranges
                parts.Add(Num(r.Start) & "-" & Num(r.End))
            Next
            Return String.Join("; ", parts)
        End Function

        Friend Shared Function Num(ByVal d As Double) As String
            Return d.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class ChartBreakInfo
        Public Property LineType As ChartBreakLineType
        Public Property LineSpacing As Double
        Public Property LineColor As Color
        Public Property LineWidth As Single
        Public Property LineStyle As Drawing2D.DashStyle
        Public Property SpacingColor As Color
    End Class

    Public Class ChartLineInfo
        Public Property ForeColor As Color
        Public Property BackColor As Color
    End Class

    Public Class ChartAxis
        Public Sub New(ByVal orientation As ChartOrientation)
            Me.Orientation = orientation
        End Sub
        Public Property Orientation As ChartOrientation
        Public Property Title As String = ""
        Public Property DrawGrid As Boolean
        Public Property RangeType As ChartAxisRangeType
        Public Property HidePartialLabels As Boolean
        Public Property OpposedPosition As Boolean
        Public Property LabelIntersectAction As ChartLabelIntersectAction
        Public Property ValueType As ChartValueType
        Public Property EdgeLabelsDrawingMode As ChartAxisEdgeLabelsDrawingMode
        Public Property TickLabelsDrawingMode As ChartAxisTickLabelDrawingMode
        Public Property MakeBreaks As Boolean
        Public ReadOnly Property GridLineType As New ChartLineInfo
        Public ReadOnly Property BreakRanges As New ChartBreakRanges
        Public ReadOnly Property BreakInfo As New ChartBreakInfo
    End Class

    ''' <summary>The data of a series: point i has one X value and its Y values.</summary>
    Public Interface IChartSeriesModel
        ReadOnly Property Count As Integer
        Function GetX(ByVal xIndex As Integer) As Double
        Function GetY(ByVal xIndex As Integer) As Double()
    End Interface

    ''' <summary>The series' own point store (ChartSeries.Points).</summary>
    Public Class ChartPointCollection
        Implements IChartSeriesModel

        Private ReadOnly xs As New List(Of Double)
        Private ReadOnly ys As New List(Of Double())

        Public Sub Add(ByVal x As Double, ByVal y As Double)
            xs.Add(x)
            ys.Add(New Double() {y})
        End Sub
        Public ReadOnly Property Count As Integer Implements IChartSeriesModel.Count
            Get
                Return xs.Count
            End Get
        End Property
        Public Function GetX(ByVal xIndex As Integer) As Double Implements IChartSeriesModel.GetX
            Return xs(xIndex)
        End Function
        Public Function GetY(ByVal xIndex As Integer) As Double() Implements IChartSeriesModel.GetY
            Return ys(xIndex)
        End Function
    End Class

    Public Class ChartStyleInfo
        Public Property Interior As BrushInfo
        Public Property ToolTip As String
    End Class

    Public Class ChartSeries
        Public Sub New(ByVal name As String, ByVal type As ChartSeriesType)
            Me.Name = name
            Me.Type = type
            SeriesModel = Points
        End Sub
        Public Property Name As String
        Public Property Text As String
        Public Property Type As ChartSeriesType
        Public ReadOnly Property Points As New ChartPointCollection
        ''' <summary>The data the chart renders; the series' own Points unless set otherwise.</summary>
        Public Property SeriesModel As IChartSeriesModel
        Public Property XAxis As ChartAxis
        ''' <summary>Nothing means the chart's PrimaryYAxis.</summary>
        Public Property YAxis As ChartAxis
        Public Property DrawColumnSeparatingLines As Boolean
        Public ReadOnly Property Style As New ChartStyleInfo
        Public Property PointsToolTipFormat As String
    End Class

    Public Class ChartSeriesCollection
        Inherits ObjectModel.Collection(Of ChartSeries)
        ''' <summary>
        ''' Both methods are empty in this stub, while Syncfusion's collection holds back chart
        ''' updates between BeginUpdate and EndUpdate; here nothing is deferred.
        ''' </summary>
        Public Sub BeginUpdate()
        End Sub
        Public Sub EndUpdate()
        End Sub
    End Class

    Public Class ChartFormatAxisLabelEventArgs
        Inherits EventArgs
        Public Property AxisOrientation As ChartOrientation
        Public Property Value As Double
        Public Property Label As String
        Public Property Handled As Boolean
    End Class

    Public Class ChartPrepareStyleInfoEventArgs
        Inherits EventArgs
        Public Property Index As Integer
        Public Property Style As New ChartStyleInfo
        Public Property Handled As Boolean
    End Class

    Public Class ChartLegend
        Public Property Text As String
        Public Property Visible As Boolean = True
        Public Property RepresentationType As ChartLegendRepresentationType
    End Class

    Public Class ChartAreaInfo
        Public Property BackInterior As BrushInfo
        Public Property YAxesLayoutMode As ChartAxesLayoutMode
    End Class

    Public Class ChartBorderAppearance
        Public Property SkinStyle As ChartBorderSkinStyle
    End Class

End Namespace
