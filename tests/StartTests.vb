''' <summary>
''' Fetches both application pages with one browser and requires HTTP 200 from each.
''' </summary>
<Collection("app")>
Public Class StartTests
    <Fact>
    Public Sub StartedApplicationServesItsPages()
        Dim b As New Browser()
        For Each page As String In {"Default_WGR.aspx", "Graph_UPS_BatteryStatus.aspx"}
            b.Get(page)
            Assert.Equal(200, CInt(b.Status))
        Next
    End Sub
End Class
