Imports Syncfusion.Windows.Forms.Chart

Namespace ChartImportData

    ''' <summary>
    ''' A chart series model that keeps each point's X data (a timestamp) beside its Y values, for
    ''' the Graph page's axis labels and tooltips. A point's X value is its index.
    ''' </summary>
    Public Class ChartOversizedDataBindModel
        Implements IChartSeriesModel

        Private ReadOnly XData As New List(Of Object)
        Private ReadOnly YData As New List(Of Double())

        Public ReadOnly Property Count As Integer Implements IChartSeriesModel.Count
            Get
                Return XData.Count
            End Get
        End Property

        Public Function GetXData(ByVal xIndex As Integer) As Object
            Return XData(xIndex)
        End Function

        Public Function GetX(ByVal xIndex As Integer) As Double Implements IChartSeriesModel.GetX
            Return xIndex
        End Function

        Public Function GetY(ByVal xIndex As Integer) As Double() Implements IChartSeriesModel.GetY
            Return YData(xIndex)
        End Function

    End Class

End Namespace
