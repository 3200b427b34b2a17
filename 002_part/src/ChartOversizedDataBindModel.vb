Namespace ChartImportData

    ''' <summary>
    ''' A chart series model that keeps each point's X data (a timestamp) beside its Y values, for
    ''' the Graph page's axis labels and tooltips.
    ''' </summary>
    Public Class ChartOversizedDataBindModel

        Private ReadOnly XData As New List(Of Object)
        Private ReadOnly YData As New List(Of Double())

        Public ReadOnly Property Count As Integer
            Get
                Return XData.Count
            End Get
        End Property

        Public Function GetXData(ByVal xIndex As Integer) As Object
            Return XData(xIndex)
        End Function

        Public Function GetY(ByVal xIndex As Integer) As Double()
            Return YData(xIndex)
        End Function

    End Class

End Namespace
