' Stand-in for the Syncfusion controls (a paid product that is not available here): the brush
' type that the pages pass to the chart. It only keeps its gradient style and colours, which the
' stand-in chart control renders as plain HTML.
Imports System.Drawing

Namespace Syncfusion.Drawing

    Public Enum GradientStyle
        BackwardDiagonal
        ForwardDiagonal
    End Enum

    Public Class BrushInfo
        Public Sub New(ByVal style As GradientStyle, ByVal color1 As Color, ByVal color2 As Color)
            Me.Style = style
            Me.Colors = New Color() {color1, color2}
        End Sub

        Public ReadOnly Property Style As GradientStyle
        ''' <summary>The colours in the order given; the chart renders the first one.</summary>
        Public ReadOnly Property Colors As Color()
    End Class

End Namespace
