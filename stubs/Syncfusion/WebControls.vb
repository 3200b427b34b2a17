' Stand-in for the Syncfusion controls (a paid product that is not available here): the web
' controls that the pages use. ChartWebControl renders plain HTML of what the page set on it;
' WaitingPopup renders nothing.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Syncfusion.Windows.Forms.Chart

Namespace Syncfusion.Web.UI.WebControls.Shared

    Public Class WaitingPopup
        Inherits WebControl
        ''' <summary>
        ''' This stub writes no markup at all. The library's waiting popup renders its popup markup.
        ''' </summary>
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        End Sub
    End Class

End Namespace

Namespace Syncfusion.Web.UI.WebControls.Chart

    Public Class ChartWebControl
        Inherits WebControl

        Public Event ChartFormatAxisLabel(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs)

        Public Property Text As String = ""
        Public ReadOnly Property Series As New ChartSeriesCollection
        Public ReadOnly Property Legend As New ChartLegend
        Public ReadOnly Property ChartArea As New ChartAreaInfo
        Public ReadOnly Property BorderAppearance As New ChartBorderAppearance
        Public ReadOnly Property PrimaryXAxis As New ChartAxis(ChartOrientation.Horizontal)
        Public ReadOnly Property PrimaryYAxis As New ChartAxis(ChartOrientation.Vertical)
        ''' <summary>Axes added besides the two primary ones.</summary>
        Public ReadOnly Property Axes As New List(Of ChartAxis)
        ''' <summary>
        ''' This setting and those after it, as well as ChartArea and BorderAppearance, are only
        ''' stored here, because Render never reads them. In the library, the palette, interiors,
        ''' spacing, zooming, tooltips and legend position all shape the rendered chart.
        ''' </summary>
        Public Property BackInterior As Syncfusion.Drawing.BrushInfo
        Public Property ChartInterior As Syncfusion.Drawing.BrushInfo
        Public Property LegendPosition As ChartDock
        Public Property CustomPalette As Color()
        Public Property Palette As ChartColorPalette
        Public Property ElementsSpacing As Integer
        Public Property ColumnDrawMode As ChartColumnDrawMode
        Public Property SpacingBetweenPoints As Single
        Public Property SpacingBetweenSeries As Single
        Public Property Spacing As Single
        Public Property RandomDataPresent As Boolean
        Public Property EnableXZooming As Boolean
        Public Property EnableYZooming As Boolean
        Public Property CalcRegions As Boolean
        Public Property ShowToolTips As Boolean

        ''' <summary>
        ''' Raises ChartFormatAxisLabel once per distinct X value of all series (ascending), then
        ''' writes the chart as a div holding the title, the legend (while visible), a table of
        ''' axes and a table of series.
        ''' </summary>
        Protected Overrides Sub Render(ByVal w As HtmlTextWriter)
            Dim labels As New SortedDictionary(Of Double, String)
            For Each s As ChartSeries In Series
                For i As Integer = 0 To s.SeriesModel.Count - 1
                    labels(s.SeriesModel.GetX(i)) = Nothing
                Next
            Next
            For Each x As Double In New List(Of Double)(labels.Keys)
                Dim e As New ChartFormatAxisLabelEventArgs With {
                    .AxisOrientation = ChartOrientation.Horizontal, .Value = x, .Label = ChartBreakRanges.Num(x), .Handled = False}
                ' The stub raises the event only for the horizontal axis, once per distinct X
                ' value, with Label preset to the plain number. The library also raises it for the
                ' labels of vertical axes.
                RaiseEvent ChartFormatAxisLabel(Me, e)
                labels(x) = e.Label
            Next

            If Not String.IsNullOrEmpty(ClientID) Then w.AddAttribute(HtmlTextWriterAttribute.Id, ClientID)
            w.AddAttribute(HtmlTextWriterAttribute.Class, "chart")
            w.RenderBeginTag(HtmlTextWriterTag.Div)
            Cell(w, HtmlTextWriterTag.Div, "title", Text)

            If Legend.Visible Then
                w.AddAttribute(HtmlTextWriterAttribute.Class, "legend")
                w.RenderBeginTag(HtmlTextWriterTag.Ul)
                For Each s As ChartSeries In Series
                    Cell(w, HtmlTextWriterTag.Li, "legend-item", If(String.IsNullOrEmpty(s.Text), s.Name, s.Text))
                Next
                w.RenderEndTag()
            End If

            Dim allAxes As New List(Of ChartAxis) From {PrimaryXAxis, PrimaryYAxis}
            For Each a As ChartAxis In Axes
                If Not allAxes.Contains(a) Then allAxes.Add(a)
            Next
            w.AddAttribute(HtmlTextWriterAttribute.Class, "axes")
            w.RenderBeginTag(HtmlTextWriterTag.Table)
            For Each a As ChartAxis In allAxes
                w.AddAttribute(HtmlTextWriterAttribute.Class, "axis")
                w.AddAttribute("data-orientation", a.Orientation.ToString())
                w.RenderBeginTag(HtmlTextWriterTag.Tr)
                Cell(w, HtmlTextWriterTag.Td, "axis-title", a.Title)
                Cell(w, HtmlTextWriterTag.Td, "breaks", If(a.MakeBreaks, a.BreakRanges.ToString(), ""))
                w.AddAttribute(HtmlTextWriterAttribute.Class, "labels")
                w.RenderBeginTag(HtmlTextWriterTag.Td)
                If a.Orientation = ChartOrientation.Horizontal Then
                    For Each kv As KeyValuePair(Of Double, String) In labels
                        w.AddAttribute("data-x", ChartBreakRanges.Num(kv.Key))
                        Cell(w, HtmlTextWriterTag.Span, "label", kv.Value)
                    Next
                End If
                w.RenderEndTag()
                w.RenderEndTag()
            Next
            w.RenderEndTag()

            w.AddAttribute(HtmlTextWriterAttribute.Class, "series-list")
            w.RenderBeginTag(HtmlTextWriterTag.Table)
            For Each s As ChartSeries In Series
                w.AddAttribute(HtmlTextWriterAttribute.Class, "series")
                w.RenderBeginTag(HtmlTextWriterTag.Tr)
                Cell(w, HtmlTextWriterTag.Td, "name", s.Name)
                Cell(w, HtmlTextWriterTag.Td, "text", s.Text)
                Cell(w, HtmlTextWriterTag.Td, "type", s.Type.ToString())
                Cell(w, HtmlTextWriterTag.Td, "y-axis", If(s.YAxis, PrimaryYAxis).Title)
                Cell(w, HtmlTextWriterTag.Td, "color", ColorText(s.Style.Interior))
                Cell(w, HtmlTextWriterTag.Td, "tooltip", s.PointsToolTipFormat)
                w.AddAttribute(HtmlTextWriterAttribute.Class, "points")
                w.RenderBeginTag(HtmlTextWriterTag.Td)
                For i As Integer = 0 To s.SeriesModel.Count - 1
                    Dim x As String = ChartBreakRanges.Num(s.SeriesModel.GetX(i))
                    Dim y As String = ChartBreakRanges.Num(s.SeriesModel.GetY(i)(0))
                    w.AddAttribute("data-x", x)
                    w.AddAttribute("data-y", y)
                    Cell(w, HtmlTextWriterTag.Span, "point", x & "; " & y)
                Next
                w.RenderEndTag()
                w.RenderEndTag()
            Next
            w.RenderEndTag()
            w.RenderEndTag()
        End Sub

        Private Shared Sub Cell(ByVal w As HtmlTextWriter, ByVal tag As HtmlTextWriterTag, ByVal cls As String, ByVal text As String)
            w.AddAttribute(HtmlTextWriterAttribute.Class, cls)
            w.RenderBeginTag(tag)
            w.WriteEncodedText(If(text, ""))
            w.RenderEndTag()
        End Sub

        Private Shared Function ColorText(ByVal brush As Syncfusion.Drawing.BrushInfo) As String
            If brush Is Nothing OrElse brush.Colors.Length = 0 OrElse brush.Colors(0).IsEmpty Then Return ""
            Dim c As Color = brush.Colors(0)
            If c.IsNamedColor Then Return c.Name
            Return "#" & c.R.ToString("X2") & c.G.ToString("X2") & c.B.ToString("X2")
        End Function
    End Class

End Namespace
