Imports System.Text.RegularExpressions

''' <summary>
''' Joining the "app" collection lets these tests share the one AppFixture that starts the site.
''' xUnit runs the tests of one collection one after another, which matters because every
''' constructor clears the shared tables.
''' </summary>
<Collection("app")>
Public Class BatteryChartTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from these rows. The battery
    ''' is node Id, its temperature is Id+1 and its resistance is Id+2. Voltage limits are
    ''' 12000–14000, temperature limits 10–40 and resistance limits 1–9. Node 40 reads 13000, 25 and
    ''' 4, all inside the limits. Node 43's temperature of 45 is above its UCL of 40.
    ''' </summary>
    Public Sub New()
        AppFixture.ClearTables()
        ' Battery nodes 40 and 43 (UPS1 Bank1), each with its temperature and resistance limit nodes.
        For Each battery In {New With {.Id = 40, .Name = "UPS1_Bank1_Battery1"}, New With {.Id = 43, .Name = "UPS1_Bank1_Battery2"}}
            AppFixture.Sql("INSERT INTO Nodesettings (NodeID, DeviceDetail, description, UCL, LCL) VALUES (@p0, 'UPS', @p1, 14000, 12000)", battery.Id, battery.Name)
            AppFixture.Sql("INSERT INTO Nodesettings (NodeID, DeviceDetail, description, UCL, LCL) VALUES (@p0, 'UPS', @p1, 40, 10)", battery.Id + 1, battery.Name & "_Temp")
            AppFixture.Sql("INSERT INTO Nodesettings (NodeID, DeviceDetail, description, UCL, LCL) VALUES (@p0, 'UPS', @p1, 9, 1)", battery.Id + 2, battery.Name & "_Res")
        Next
        AppFixture.Sql("INSERT INTO WTRUPSLastReadings (NodeID, Reading1, Reading2, Reading3, Timestamp) VALUES (40, 13000, 25, 4, @p0)", Now)
        AppFixture.Sql("INSERT INTO WTRUPSLastReadings (NodeID, Reading1, Reading2, Reading3, Timestamp, Above_UCL2) VALUES (43, 13500, 45, 5, @p0, 'TRUE')", Now)
    End Sub

    ''' <summary>
    ''' Each chart series is one tr with class "series". The lazy match with Singleline stops each
    ''' match at its own row's closing tag.
    ''' </summary>
    Private Shared Function Series(ByVal b As Browser) As String()
        Return Regex.Matches(b.Html, "<tr class=""series"">.*?</tr>", RegexOptions.Singleline).Cast(Of Match).Select(Function(m) m.Value).ToArray()
    End Function

    <Fact>
    Public Sub OneBatteryIsChartedWithItsVoltage()
        Dim b As New Browser()
        b.Get("Graph_UPS_BatteryStatus.aspx")
        b.Click("Add_Button", "UPS_DropDownList", "UPS1", "Bank_DropDownList", "Bank1", "Battery_ListBox", "Battery1")
        Assert.Equal("40", b.Value("SelectedNodeID_TextBox"))
        Dim rows As String() = Series(b)
        Assert.Single(rows)
        Assert.Contains("40-UPS1_Bank1_Battery1_Voltage", rows(0))
        ' The named colour Green is the colour expected for a reading inside its limits.
        Assert.Contains("Green", rows(0))
        Assert.Contains("Data= 13000.0", rows(0))
        ' The voltage LCL and UCL from the constructor, 12000 and 14000, are expected as one-wide
        ' axis break ranges.
        Assert.Contains("12000-12001; 14000-14001", b.Html)
        Assert.Contains("class=""legend""", b.Html)
    End Sub

    <Fact>
    Public Sub AllBatteriesAreFoundOnTheFirstLoad()
        Dim b As New Browser()
        b.Get("Graph_UPS_BatteryStatus.aspx")
        ' With no choice made, the first load is expected to select both batteries.
        Assert.Equal("40,43", b.Value("SelectedNodeID_TextBox"))
        Dim rows As String() = Series(b)
        Assert.Equal(2, rows.Length)
        Assert.Contains("43-UPS1_Bank1_Battery2_Voltage", rows(1))
    End Sub

    <Fact>
    Public Sub EachMeasurementGetsItsSeriesAndOutOfLimitIsRed()
        Dim b As New Browser()
        b.Get("Graph_UPS_BatteryStatus.aspx")
        ' Passing Nothing for Legend_CheckBox drops it from the posted form, so the box goes back
        ' unchecked.
        b.Click("Add_Button", "Temperature_CheckBox", "on", "Resistance_CheckBox", "on", "Legend_CheckBox", Nothing)
        Dim rows As String() = Series(b)
        ' Two batteries times three measurements gives six series.
        Assert.Equal(6, rows.Length)
        Dim temp43 As String = rows.Single(Function(r) r.Contains("43-UPS1_Bank1_Battery2_Temperature"))
        ' Node 43's temperature of 45 is above the UCL of 40, so it is Red. Node 40's 25 lies
        ' within 10–40, so it stays Green.
        Assert.Contains("Red", temp43)
        Assert.Contains("Temperature (C)", temp43)
        Assert.Contains("Resistance (mOhm)", rows.Single(Function(r) r.Contains("40-UPS1_Bank1_Battery1_Resistance")))
        Assert.Contains("Green", rows.Single(Function(r) r.Contains("40-UPS1_Bank1_Battery1_Temperature")))
        Assert.Contains("10-11; 40-41", b.Html)
        Assert.DoesNotContain("class=""legend""", b.Html)
    End Sub

    <Fact>
    Public Sub AChoiceThatFindsNoNodeLeavesTheChartEmpty()
        Dim b As New Browser()
        b.Get("Graph_UPS_BatteryStatus.aspx")
        b.Click("Add_Button", "UPS_DropDownList", "UPS2", "Bank_DropDownList", "Bank1", "Battery_ListBox", "Battery1")
        ' UPS2 has no rows in Nodesettings, so no node matches.
        Assert.Equal("", b.Value("SelectedNodeID_TextBox"))
        Assert.Empty(Series(b))
        Assert.DoesNotContain("class=""legend""", b.Html)
    End Sub

    <Fact>
    Public Sub ANullReadingDropsOnlyThatBatterysSeries()
        ' Only node 40's readings become null. Its three series should vanish while battery 43
        ' keeps its own, and no error should be shown.
        AppFixture.Sql("UPDATE WTRUPSLastReadings SET Reading1 = NULL, Reading2 = NULL, Reading3 = NULL WHERE NodeID = 40")
        Dim b As New Browser()
        b.Get("Graph_UPS_BatteryStatus.aspx")
        b.Click("Add_Button", "Temperature_CheckBox", "on", "Resistance_CheckBox", "on")
        Dim rows As String() = Series(b)
        Assert.Equal(3, rows.Length)
        Assert.All(rows, Sub(r) Assert.Contains("43-UPS1_Bank1_Battery2", r))
        Assert.Equal("", b.Text("ErrorDisplay_Label"))
    End Sub

    <Fact>
    Public Sub AFailureShowsTheErrorMessage()
        ' A null limit is expected to make the first load fail and show the message.
        AppFixture.Sql("UPDATE Nodesettings SET UCL = NULL WHERE NodeID = 40")
        Dim b As New Browser()
        b.Get("Graph_UPS_BatteryStatus.aspx")
        Assert.Equal("Unable to load the data. Please try again.", b.Text("ErrorDisplay_Label"))
    End Sub
End Class

''' <summary>
''' This class joins no collection, so it needs neither the running site nor the database.
''' </summary>
Public Class NodeListTests
    ''' <summary>
    ''' The page is made without its constructor: outside the host, Mono's web configuration has no
    ''' connection string for the constructor to read. Its log object is made the same way.
    ''' </summary>
    <Fact>
    Public Sub GetNodeListParsesListsAndRanges()
        ' GetUninitializedObject creates the page without running any constructor, leaving every
        ' field at its default.
        Dim page = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Graph_UPS_BatteryStatus)), Graph_UPS_BatteryStatus)
        GetType(Graph_UPS_BatteryStatus).GetField("globalObject", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
            SetValue(page, Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(WGRDataCollectionSvc.CGlobal)))
        ' "3-5" expands to 3, 4 and 5. A trailing comma adds nothing, and a repeated range adds no
        ' duplicates. A reversed range gives an empty list, while a non-number makes the whole
        ' result Nothing.
        Assert.Equal({1, 3, 4, 5, 8}, page.GetNodeList("1,3-5,8"))
        Assert.Equal({1, 2}, page.GetNodeList("1,2,"))
        Assert.Equal({1, 2}, page.GetNodeList("1,2,1-2"))
        Assert.Empty(page.GetNodeList("5-3"))
        Assert.Null(page.GetNodeList("1,x"))
    End Sub
End Class
