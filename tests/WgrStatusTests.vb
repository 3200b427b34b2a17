Imports System.Text.RegularExpressions

<Collection("app")>
Public Class WgrStatusTests

    ''' <summary>
    ''' xUnit makes a new instance per test, so every test starts from empty tables.
    ''' </summary>
    Public Sub New()
        AppFixture.ClearTables()
    End Sub

    ''' <summary>
    ''' Defaults give precision 1, a range of 0 to 100 and limits of -1000 and 1000, so a reading of
    ''' 5 is never an excursion.
    ''' </summary>
    Private Shared Sub Node(ByVal id As Integer, Optional ByVal nodeDetail As String = "", Optional ByVal precision As Integer = 1,
                            Optional ByVal maxValue As Double = 100, Optional ByVal ucl As Double = 1000, Optional ByVal lcl As Double = -1000)
        AppFixture.Sql("INSERT INTO Nodesettings (NodeID, DeviceDetail, description, UCL, LCL, SampleRate, [Precision], NodeDetail, MaxValue, MinValue) " &
                       "VALUES (@p0, 'WGR', @p1, @p2, @p3, 60, @p4, @p5, @p6, 0)", id, "Node" & id, ucl, lcl, precision, nodeDetail, maxValue)
    End Sub

    ''' <summary>
    ''' Stamps the reading age seconds before now; the limit flags are set directly as TRUE or FALSE
    ''' strings, not derived from the node's limits.
    ''' </summary>
    Private Shared Sub Reading(ByVal id As Integer, ByVal value As Double, Optional ByVal age As Integer = 10, Optional ByVal battery As Integer = 90,
                               Optional ByVal errors As String = "", Optional ByVal errorVal As String = "", Optional ByVal belowLcl As String = "FALSE", Optional ByVal aboveUcl As String = "FALSE")
        AppFixture.Sql("INSERT INTO LastReadings (NodeID, Reading, TimeStamp, BatteryStatus, Errors, Error_val, Below_LCL, Above_UCL) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                       id, value, Now.AddSeconds(-age), battery, errors, errorVal, belowLcl, aboveUcl)
    End Sub

    ''' <summary>The grid row whose first cell holds the node ID.</summary>
    Private Shared Function Row(ByVal html As String, ByVal id As Integer) As String
        ' Singleline lets the lazy match cross lines and stop at the first closing tr; the exact
        ' cell keeps id 1 from matching row 11, and a missing row gives an empty string.
        Return Regex.Match(html, "<tr[^>]*>\s*<td>" & id & "</td>.*?</tr>", RegexOptions.Singleline).Value
    End Function

    Private Shared Function Label(ByVal row As String, ByVal name As String) As String
        ' Captures the text of the first element whose id contains name, up to the next tag, or an
        ' empty string when none matches.
        Return Regex.Match(row, "id=""[^""]*" & name & "[^""]*""[^>]*>([^<]*)<").Groups(1).Value
    End Function

    <Fact>
    Public Sub StatusGridShowsEachRowsStatusAndColour()
        For id As Integer = 1 To 7
            Node(id)
        Next
        ' Node 1 has no reading, while nodes 2 to 7 each trigger one condition in the order of
        ' expected.
        Reading(2, 5, age:=3600)
        Reading(3, 5, errors:="ERROR", errorVal:="E7")
        Reading(4, 5, belowLcl:="TRUE")
        Reading(5, 5, aboveUcl:="TRUE")
        Reading(6, 5, battery:=15)
        Reading(7, 5.25)
        Dim html As String = New Browser().Get("Default_WGR.aspx")
        Dim expected = {"No Data", "Inactive", "Error-E7", "Lower Ctl Limit", "Upper Ctl Limit", "Low Battery", "OK"}
        ' Nothing means the OK row carries no background colour at all; LightGr passes as a prefix
        ' of any colour name starting with it.
        Dim colours = {"LightGr", "LightBlue", "LightPink", "PeachPuff", "PeachPuff", "Yellow", Nothing}
        For id As Integer = 1 To 7
            Dim r As String = Row(html, id)
            Assert.Equal(expected(id - 1), Label(r, "lblError"))
            If colours(id - 1) Is Nothing Then
                Assert.DoesNotContain("background-color", r)
            Else
                Assert.Contains("background-color:" & colours(id - 1), r)
            End If
        Next
        ' The reading 5.25 at precision 1 must show as 5.3, so a midpoint rounds up, not to even.
        Assert.Equal("5.3", Label(Row(html, 7), "lblReading"))
    End Sub

    <Fact>
    Public Sub ReadingsAreFormattedByNodeTypeAndRange()
        ' Binary node details map 1 to TRUE or ACTIVE and 0 to OFF.
        Node(1, "BINARY-T/F") : Reading(1, 1)
        Node(2, "BINARY-O/O") : Reading(2, 0)
        Node(3, "BINARY-A/I") : Reading(3, 1)
        ' With precision -1, decimals shrink as MaxValue grows: 1234.56 under 5000 shows 1235,
        ' while 1.23456 under 5 shows 1.235.
        Node(4, precision:=-1, maxValue:=5000) : Reading(4, 1234.56)
        Node(5, precision:=-1, maxValue:=500) : Reading(5, 123.44)
        Node(6, precision:=-1, maxValue:=50) : Reading(6, 12.3456)
        Node(7, precision:=-1, maxValue:=5) : Reading(7, 1.23456)
        Dim html As String = New Browser().Get("Default_WGR.aspx")
        Dim expected = {"TRUE", "OFF", "ACTIVE", "1235", "123.4", "12.35", "1.235"}
        For id As Integer = 1 To 7
            Assert.Equal(expected(id - 1), Label(Row(html, id), "lblReading"))
        Next
    End Sub

    <Fact>
    Public Sub AlarmStatusFollowsExcursionsAndLowBattery()
        Node(1, ucl:=10, lcl:=0) : Reading(1, 5)
        Node(2, ucl:=10, lcl:=0) : Reading(2, 5)
        Dim b As New Browser()
        b.Get("Default_WGR.aspx")
        ' Both readings lie within 0 to 10 at battery 90, so the button is lime with no title.
        Dim button As String = b.Input("Button1")
        Assert.Equal("Alarm Status", Browser.Attr(button, "value"))
        Assert.Contains("background-color:Lime", button)
        Assert.Null(Browser.Attr(button, "title"))

        ' A low battery on a node other than the first, with every reading inside its limits.
        AppFixture.Sql("UPDATE LastReadings SET BatteryStatus = 20 WHERE NodeID = 2")
        b.Get("Default_WGR.aspx")
        button = b.Input("Button1")
        ' The low battery alone turns the button red and gives it a title.
        Assert.Contains("background-color:Red", button)
        Assert.Equal("Lower Battery", Browser.Attr(button, "title"))

        ' Node 2 at 11 exceeds its upper limit of 10: the button stays red, but the battery title
        ' must clear.
        AppFixture.Sql("UPDATE LastReadings SET Reading = 11, BatteryStatus = 90 WHERE NodeID = 2")
        b.Get("Default_WGR.aspx")
        button = b.Input("Button1")
        Assert.Contains("background-color:Red", button)
        Assert.Null(Browser.Attr(button, "title"))
    End Sub

    <Fact>
    Public Sub ExportSendsEveryRowWithItsStatus()
        ' Only node 51 has a reading, and its row is absent from the first page, so only the
        ' export shows every row.
        For id As Integer = 1 To 51
            Node(id)
        Next
        Reading(51, 5, errors:="ERROR", errorVal:="E9")
        Dim b As New Browser()
        b.Get("Default_WGR.aspx")
        Assert.Equal("", Row(b.Html, 51))
        ' Export must return an xls attachment holding rows 50 and 51 with their statuses and no
        ' form.
        b.Click("Export_Button")
        Assert.Equal(200, CInt(b.Status))
        Assert.Equal("application/vnd.xls", b.Response.Content.Headers.ContentType.MediaType)
        Assert.Equal("attachment", b.Response.Content.Headers.ContentDisposition.DispositionType)
        Assert.Equal("FileName.xls", b.Response.Content.Headers.ContentDisposition.FileName)
        Assert.Equal("No Data", Label(Row(b.Html, 50), "lblError"))
        Assert.Equal("Error-E9", Label(Row(b.Html, 51), "lblError"))
        Assert.DoesNotContain("<form", b.Html)
    End Sub

    <Fact>
    Public Sub DuplicateCheckRunsWithoutError()
        Node(1) : Node(2)
        AppFixture.Sql("INSERT INTO Readings_EngValue (NodeID, TimeStamp, Reading) VALUES (1, @p0, 5)", Now.AddHours(-1))
        AppFixture.Sql("INSERT INTO Readings_EngValue (NodeID, TimeStamp, Reading) VALUES (2, @p0, 7)", Now.AddHours(-1))
        ' Only log text written after this length, during this request, is checked.
        Dim before As Integer = AppFixture.LogText("WGRWebApp").Length
        Dim b As New Browser()
        b.Get("Default_WGR.aspx")
        Assert.Equal(200, CInt(b.Status))
        Dim lines As String = AppFixture.LogText("WGRWebApp").Substring(before)
        Assert.Contains("Enter Page_Load()", lines)
        ' Passes when Page_Load entry is logged and no new line mentions Error.
        Assert.DoesNotContain("Error", lines)
    End Sub
End Class
