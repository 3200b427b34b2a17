' Renders a Syncfusion column chart of the latest UPS battery readings (voltage, temperature and
' resistance) for the batteries picked in the UPS, bank and battery controls. On each load,
' Page_Load styles the chart and its two extra Y axes, clears the series and calls AddNode.
' AddNode turns the control selection into a node-ID string in SelectedNodeID_TextBox, and
' GetNodeList parses that string into IDs. For each ticked measurement, one query per node gives a
' red or green column series, and that axis gets breaks at the limit values read.
' Device_Description, the node-ID text and the axis fields are shared state: the axes must be
' added in InitializeControlSettings before the AddNode_* methods attach series to them.
#Region "Namespaces"
Imports System.Text
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Convert
Imports Syncfusion.Web.UI.WebControls.Shared
Imports System.Web.UI.WebControls
Imports Syncfusion.Windows.Forms.Chart
Imports System.Drawing
#End Region

Partial Public Class Graph_UPS_BatteryStatus
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region "Vars"

    ''' <summary>
    ''' Declared but never read or written anywhere in this class.
    ''' </summary>
    Private NodeDescList As New List(Of String)
    ''' <summary>
    ''' Helper used for logging, for the user-facing error text shown after a caught exception, and
    ''' for mapping battery descriptions to node IDs.
    ''' </summary>
    Private globalObject As New CGlobal
    ''' <summary>
    ''' Passed as the module tag on every Log call in this page.
    ''' </summary>
    Private ModuleName As String = "Graph_UPS_BatteryStatus"
    ''' <summary>
    ''' Read when the page instance is built, so a missing "WGRWebApp" connection entry fails page
    ''' creation rather than a query.
    ''' </summary>
    Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString
    ''' <summary>
    ''' Starts True on every page instance, so Page_Load redraws the chart on every request, not
    ''' only after Add_Button is clicked.
    ''' </summary>
    Dim UpdateGraph As Boolean = True
    ''' <summary>
    ''' Temperature axis. It is created fresh with each page instance, so its settings and break
    ''' ranges are rebuilt on every request.
    ''' </summary>
    Dim secYAxis As New ChartAxis(ChartOrientation.Vertical)
    ''' <summary>
    ''' Resistance axis, built and reset per request in the same way as secYAxis.
    ''' </summary>
    Dim terYAxis As New ChartAxis(ChartOrientation.Vertical)
    ''' <summary>
    ''' Keyed by node ID, with the text used in series names. It is handed to
    ''' GetNodeIDListFromDescription and later indexed in the AddNode_* methods; nothing else in
    ''' this class fills it, so a node ID without an entry throws there, and that method's Catch
    ''' handles it.
    ''' </summary>
    Private Device_Description As New Dictionary(Of Int32, String)
#End Region

    ''' <summary>
    ''' Order matters: styling and axis registration must happen before AddNode assigns series to
    ''' secYAxis and terYAxis. The legend check at the end runs after the series exist.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Turns off response caching so each request shows current readings instead of a cached
        ' chart image page.
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        globalObject.Log("Enter Page_Load()", "WGRWebApp", ModuleName)
        ' On the first request this seeds the node-ID text box. AddNode recomputes it anyway, so
        ' the box always reflects the current control selection when a graph is drawn.
        If Not IsPostBack Then
            FillNodeList()
        End If

        ' Also registers the temperature and resistance axes with the chart when their check boxes
        ' are ticked.
        InitializeControlSettings()
        ClearAllGraph()
        If UpdateGraph = True Then
            AddNode()
        End If
        ' Hides the legend when no series were added, for example when nothing is selected or the
        ' first node has no reading row, even if Legend_CheckBox is ticked.
        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If

    End Sub

#Region "Initialize Controls"
    ''' <summary>
    ''' Applies the fixed look of the chart and configures the two extra Y axes; each extra axis is
    ''' added to Chart1.Axes only when its measurement is ticked.
    ''' </summary>
    Private Sub InitializeControlSettings()
        Chart1.BackInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.BackwardDiagonal, Color.White, Color.White)
        Chart1.ChartArea.BackInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.BackwardDiagonal, Color.Transparent, Color.Transparent)
        Chart1.ChartInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.BackwardDiagonal, Color.White, Color.White)
        Chart1.LegendPosition = ChartDock.Bottom
        ' A 23-entry palette; the series built here later set their own red or green interior
        ' instead.
        Chart1.CustomPalette = New Color() {Color.SandyBrown, Color.Red, Color.BlueViolet, Color.Green, Color.LightPink, Color.MediumBlue, Color.Black, Color.Brown, Color.BurlyWood, _
        Color.CadetBlue, Color.Chocolate, Color.Coral, Color.MediumOrchid, Color.Crimson, Color.LightSlateGray, Color.MediumOrchid, Color.PeachPuff, Color.LimeGreen, Color.Moccasin, Color.Orange, _
        Color.Chartreuse, Color.YellowGreen, Color.Turquoise}
        Chart1.Palette = ChartColorPalette.Custom
        Chart1.BorderAppearance.SkinStyle = ChartBorderSkinStyle.Emboss
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryYAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.ElementsSpacing = 0
        Chart1.PrimaryXAxis.DrawGrid = False
        Chart1.PrimaryXAxis.LabelIntersectAction = ChartLabelIntersectAction.None
        Chart1.PrimaryXAxis.DrawGrid = True
        Chart1.PrimaryXAxis.GridLineType.BackColor = Color.Transparent
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryXAxis.HidePartialLabels = True
        ErrorDisplay_Label.Text = ""
        Chart1.Text = "UPS Battery Graph-Status"
        Chart1.PrimaryYAxis.Title = "Voltage(mV)"
        Chart1.PrimaryXAxis.TickLabelsDrawingMode = ChartAxisTickLabelDrawingMode.None
        Chart1.ColumnDrawMode = ChartColumnDrawMode.ClusteredMode
        Chart1.SpacingBetweenPoints = 0.0F
        Chart1.SpacingBetweenSeries = 0.0F
        Chart1.Spacing = 0.0F
        ' Stacking splits the plot area vertically among the Y axes, so voltage, temperature and
        ' resistance each get their own band instead of overlapping.
        Chart1.ChartArea.YAxesLayoutMode = ChartAxesLayoutMode.Stacking
        Chart1.PrimaryYAxis.EdgeLabelsDrawingMode = ChartAxisEdgeLabelsDrawingMode.Shift
        Chart1.RandomDataPresent = False
        'secYAxis
        secYAxis.DrawGrid = True
        secYAxis.RangeType = ChartAxisRangeType.Auto
        secYAxis.HidePartialLabels = True
        secYAxis.OpposedPosition = False
        secYAxis.LabelIntersectAction = ChartLabelIntersectAction.MultipleRows
        secYAxis.ValueType = ChartValueType.Double
        secYAxis.Orientation = ChartOrientation.Vertical
        secYAxis.GridLineType.ForeColor = Color.LightGray
        ' The axis has to be in Chart1.Axes before AddNode_SecYAxis points series at it, and
        ' AddNode_SecYAxis only runs under this same check-box test.
        If Temperature_CheckBox.Checked Then
            Chart1.Axes.Add(secYAxis)
        End If
        secYAxis.Title = "Temperature (C)"
        secYAxis.EdgeLabelsDrawingMode = ChartAxisEdgeLabelsDrawingMode.Shift
        'terYAxis
        terYAxis.DrawGrid = True
        terYAxis.RangeType = ChartAxisRangeType.Auto
        terYAxis.HidePartialLabels = True
        terYAxis.LabelIntersectAction = ChartLabelIntersectAction.MultipleRows
        terYAxis.ValueType = ChartValueType.Double
        terYAxis.Orientation = ChartOrientation.Vertical
        terYAxis.GridLineType.ForeColor = Color.LightGray
        ' Same pairing as above: terYAxis is registered only when AddNode_TerYAxis will use it.
        If Resistance_CheckBox.Checked Then
            Chart1.Axes.Add(terYAxis)
        End If
        terYAxis.Title = "Resistance (mOhm)"
        terYAxis.EdgeLabelsDrawingMode = ChartAxisEdgeLabelsDrawingMode.Shift


        ' Applies the settings that follow the check boxes, such as the legend, after the fixed
        ' styling.
        UpdateChartUserSettings()

    End Sub

    ''' <summary>
    ''' Zooming is always off; the legend follows Legend_CheckBox and is drawn with line markers.
    ''' </summary>
    Private Sub UpdateChartUserSettings()
        'Chart1 settings
        Chart1.EnableYZooming = False
        Chart1.EnableXZooming = False
        If Legend_CheckBox.Checked Then
            Chart1.Legend.Visible = True
            Chart1.Legend.RepresentationType = ChartLegendRepresentationType.Line
        Else
            Chart1.Legend.Visible = False
        End If
        ' Series are normally still empty at this point in Page_Load, so the legend text is
        ' usually blanked here.
        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
        End If
        Chart1.CalcRegions = True
        Chart1.ShowToolTips = True
    End Sub
#End Region

#Region "FillNodeList"
    ''' <summary>
    ''' Any failure while building the list, including an empty selection or an empty lookup result,
    ''' is logged and leaves the text box empty. The AddNode_* methods then draw nothing.
    ''' </summary>
    Private Sub FillNodeList()
        Try
            SelectedNodeID_TextBox.Text = GetSelectedBatteryList()
        Catch ex As Exception
            globalObject.Log(ex.Message, "WGRWebApp", ModuleName)
            SelectedNodeID_TextBox.Text = ""
        End Try
    End Sub

    ''' <summary>
    ''' Builds a comma-separated list of quoted "UPS_Bank_Battery" names from the controls, for
    ''' example UPS "U1", bank "B2" and battery "3" give 'U1_B2_3'. It then gets the matching
    ''' node-ID text from globalObject and drops that text's first character.
    ''' </summary>
    Private Function GetSelectedBatteryList() As String
        Dim BatteryNo As Integer
        Dim BankNo As Integer
        Dim stretval As String
        Dim build As New System.Text.StringBuilder
        Dim ChildNode As String
        Dim Nodelist As String

        ' The nested loops walk every bank item by every battery item; the branches below decide
        ' which of those pairs become names.
        For BankNo = 0 To Bank_DropDownList.Items.Count - 1
            For BatteryNo = 0 To Battery_ListBox.Items.Count - 1
                'If values are null then add ALL  values
                If Bank_DropDownList.SelectedValue = "ALL" Then
                    ' Bank "ALL" takes every bank item's text with every battery item's text. Item
                    ' texts are used as listed, so "ALL" items, if present, are included too.
                    build.Append("'" & UPS_DropDownList.SelectedValue & "_" & Bank_DropDownList.Items.Item(BankNo).Text & "_" & Battery_ListBox.Items.Item(BatteryNo).Text + "'")
                    build.Append(",")
                ElseIf Battery_ListBox.SelectedValue = "ALL" Then
                    build.Append("'" & UPS_DropDownList.SelectedValue & "_" & Bank_DropDownList.SelectedValue & "_" & Battery_ListBox.Items.Item(BatteryNo).Text + "'")
                    build.Append(",")
                ElseIf Battery_ListBox.Items(BatteryNo).Selected = True Then
                    build.Append("'" & UPS_DropDownList.SelectedValue & "_" & Bank_DropDownList.SelectedValue & "_" & Battery_ListBox.Items.Item(BatteryNo).Text + "'")
                    build.Append(",")
                End If
            Next
        Next

        ' Drops the trailing comma. When nothing was appended the builder is empty, Remove(-1, 1)
        ' throws ArgumentOutOfRangeException, and FillNodeList logs it and empties
        ' SelectedNodeID_TextBox.
        ChildNode = build.ToString().Remove(build.ToString().Length - 1, 1)
        ' UPS "ALL" ignores the built names and asks for every node; ChildNode is still computed
        ' first, so an empty selection throws even in this case.
        If UPS_DropDownList.SelectedValue = "ALL" Then
            Nodelist = globalObject.GetNodeIDListFromDescription("ALL", Device_Description)
        Else
            Nodelist = globalObject.GetNodeIDListFromDescription(ChildNode, Device_Description)
        End If


        If Nodelist Is Nothing Then
            stretval = ""
        Else
            ' Drops the first character of the returned text. An empty string throws here, and
            ' FillNodeList catches it.
            stretval = Nodelist.Remove(0, 1)
        End If
        Return stretval
    End Function
#End Region

#Region "User defined function to add node"
    ''' <summary>
    ''' Redraws from scratch: it clears the series, refreshes the node-ID text from the controls,
    ''' then adds one set of series per ticked measurement.
    ''' </summary>
    Private Sub AddNode()
        ' Clearing here prevents series from an earlier step in the request from sitting beside
        ' the new ones.
        Chart1.Series.Clear()
        FillNodeList()
        If Voltage_CheckBox.Checked Then
            AddNode_PrimYAxis()
        End If
        If Temperature_CheckBox.Checked Then
            AddNode_SecYAxis()
        End If
        If Resistance_CheckBox.Checked Then
            AddNode_TerYAxis()
        End If
    End Sub

    ''' <summary>
    ''' Adds one voltage column series per node, using Reading1 and the node's own Nodesettings row,
    ''' on the primary Y axis. It then breaks that axis at the limits of the last node read.
    ''' </summary>
    Private Sub AddNode_PrimYAxis()
        'Add Series/Nodes
        If SelectedNodeID_TextBox.Text = "" Then
        Else
            Chart1.Series.BeginUpdate()
            Dim intNodeCtr As Integer
            Dim dtLCL As Integer
            Dim dtNodeID As Integer
            Dim NodeIDList As List(Of Integer)
            Dim SelectStatement As String = ""
            ' GetNodeList returns Nothing on bad text; the .Count in the loop then throws and the
            ' Catch below logs it and shows the error label.
            NodeIDList = GetNodeList(SelectedNodeID_TextBox.Text)
            intNodeCtr = 0
            dtNodeID = 0
            Dim dr As System.Data.SqlClient.SqlDataReader = Nothing
            Dim scn As System.Data.SqlClient.SqlConnection = Nothing
            dtLCL = 0
            Dim dtUCL As Integer = 0

            Try
                scn = New SqlConnection(ConnectionString)
                scn.Open()

                ' intNodeCtr is both the loop index and the X position of the node's column, so
                ' columns line up in node-list order: 0, 1, 2 and so on.
                For intNodeCtr = 0 To NodeIDList.Count - 1
                    dtNodeID = NodeIDList(intNodeCtr)
                    Dim strDESC As String = Device_Description(dtNodeID)
                    Dim s As String = ""
                    ' The name has the form "ID-description_Measurement", for example "40-Bank
                    ' A_Voltage". Other code matches on this name, and the suffix keeps the three
                    ' measurements of one node apart.
                    s = dtNodeID & "-" & strDESC & "_Voltage"
                    If ContainsSeries(s) > -1 Then
                    End If

                    Dim ser_WS As New ChartSeries(s, ChartSeriesType.Column)
                    Dim OverallData As Double

                    ' The node ID is an Int32, so it is concatenated into the query as digits.
                    ' Voltage limits come from the Nodesettings row with the same node ID.
                    SelectStatement = "select Reading1,Timestamp,Above_UCL1,Below_LCL1,NS.UCL,NS.LCL from WTRUPSLastReadings NR  join Nodesettings NS on NS.NodeID=NR.NodeID where NR.NodeID=" & dtNodeID
                    Dim sqlCommand As New SqlCommand(SelectStatement, scn)
                    dr = sqlCommand.ExecuteReader()
                    ' Check whether reader contains data.  If not, stop adding nodes
                    If Not dr.HasRows Then
                        dr.Close()
                        sqlCommand = Nothing
                        Chart1.Series.EndUpdate()
                        ' Returning here ends the method, so a node with no row stops every later
                        ' node and the axis breaks for this measurement; Finally closes scn.
                        Return
                    End If
                    OverallData = 0
                    Dim AboveUCL As Boolean = False
                    Dim BelowLCL As Boolean = False
                    Dim dtime As String = ""

                    ' Each row adds a point at the same X. The tooltip uses the value and
                    ' timestamp of the last row, and the limit flags keep their last non-empty
                    ' values.
                    While dr.Read()
                        If dr(0) Is System.DBNull.Value Then
                            ' Continue For leaves the While loop and moves on to the next node, so
                            ' a null reading or timestamp drops that node's whole series,
                            ' including its colour and tooltip. The reader is closed first, as the
                            ' next node's query needs the connection.
                            dr.Close()
                            Continue For
                        Else
                            OverallData = dr(0)
                        End If

                        If dr(1) Is System.DBNull.Value Then
                            dr.Close()
                            Continue For
                        Else
                            dtime = dr(1)
                        End If
                        'Afor LCL
                        If dr(2) <> "" Then
                            ' Convert.ToBoolean accepts "True" or "False" text or a bit value; any
                            ' other text throws and is caught below, which ends the whole
                            ' measurement.
                            AboveUCL = Convert.ToBoolean(dr(2))
                        End If
                        If dr(3) <> "" Then
                            BelowLCL = Convert.ToBoolean(dr(3))
                        End If

                        ' The limits are overwritten for every row and node, so the axis breaks
                        ' below use the limits of the last node that had data.
                        dtUCL = dr(4)
                        dtLCL = dr(5)

                        ' One point per row at X = the node's list position, with Y = the reading.
                        ser_WS.Points.Add(intNodeCtr, OverallData)
                    End While
                    ser_WS.XAxis = Chart1.PrimaryXAxis
                    ser_WS.YAxis = Chart1.PrimaryYAxis
                    ser_WS.DrawColumnSeparatingLines = False
                    ser_WS.Text = s
                    dr.Close()
                    'If Data Above or Below Threshold,make the series red
                    If AboveUCL = True Or BelowLCL = True Then
                        ' A single flag is enough to turn the whole series red; otherwise it is
                        ' drawn green.
                        ser_WS.Style.Interior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.ForwardDiagonal, Color.Red, Color.Red)
                    Else
                        ser_WS.Style.Interior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.ForwardDiagonal, Color.Green, Color.Green)
                    End If

                    'Show Tooltip with series name
                    ser_WS.PointsToolTipFormat = ser_WS.Text & "; <br/> Data= " & OverallData.ToString("F01") & ";<br/>Timestamp=" & dtime

                    Chart1.CalcRegions = True
                    Chart1.ShowToolTips = True
                    Chart1.Series.Add(ser_WS)
                Next

                ' Breaks are switched on only after every node is added; the ranges come from the
                ' last limits read, or 0 and 0 if no row gave limits.
                Chart1.PrimaryYAxis.MakeBreaks = True
                ' With LCL 12 and UCL 14, this breaks the axis over 12–13 and 14–15.
                MakeBreakChart_PrimYAxis(dtLCL, dtUCL)
                scn.Close()
                Chart1.Series.EndUpdate()
            Catch Ex As Exception
                globalObject.Log(Ex.Message, "WGRWebApp", ModuleName)
                ErrorDisplay_Label.Text = globalObject.Error_Message
            Finally
                If scn IsNot Nothing Then
                    scn.Close()
                End If
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Temperature counterpart of AddNode_PrimYAxis, using Reading2. A node whose series name
    ''' already exists is skipped, and the series are placed on secYAxis.
    ''' </summary>
    Private Sub AddNode_SecYAxis()
        'Add Series/Nodes
        If SelectedNodeID_TextBox.Text = "" Then
        Else
            Chart1.Series.BeginUpdate()
            Dim intNodeCtr As Integer
            Dim dtLCL As Integer
            Dim dtNodeID As Integer
            Dim NodeIDList As List(Of Integer)
            Dim SelectStatement As String = ""
            NodeIDList = GetNodeList(SelectedNodeID_TextBox.Text)
            intNodeCtr = 0
            dtNodeID = 0
            Dim dr As System.Data.SqlClient.SqlDataReader = Nothing
            Dim scn As System.Data.SqlClient.SqlConnection = Nothing
            dtLCL = 0
            Dim dtUCL As Integer = 0

            Try
                scn = New SqlConnection(ConnectionString)
                scn.Open()

                For intNodeCtr = 0 To NodeIDList.Count - 1
                    dtNodeID = NodeIDList(intNodeCtr)
                    Dim strDESC As String = Device_Description(dtNodeID)
                    Dim s As String = ""
                    s = dtNodeID & "-" & strDESC & "_Temperature"
                    ' Skips a node whose series is already on the chart, so a repeated ID cannot
                    ' create a second series with the same name.
                    If ContainsSeries(s) > -1 Then
                        Continue For
                    End If

                    Dim ser_WS As New ChartSeries(s, ChartSeriesType.Column)
                    Dim OverallData As Double

                    ' Temperature limits come from the Nodesettings row one ID above the reading
                    ' node (NodeID+1). For node 40, row 41 supplies UCL and LCL.
                    SelectStatement = "select Reading2,Timestamp,Above_UCL2,Below_LCL2,NS.UCL,NS.LCL from WTRUPSLastReadings NR  join Nodesettings NS on NS.NodeID=NR.NodeID+1 where NR.NodeID=" & dtNodeID
                    Dim sqlCommand As New SqlCommand(SelectStatement, scn)
                    dr = sqlCommand.ExecuteReader()
                    ' Check whether reader contains data.  If not, stop adding nodes
                    If Not dr.HasRows Then
                        dr.Close()
                        sqlCommand = Nothing
                        Chart1.Series.EndUpdate()
                        ' Leaving here also skips the secYAxis break set-up, so no temperature
                        ' breaks are drawn on this request.
                        Return
                    End If
                    OverallData = 0
                    Dim AboveUCL As Boolean = False
                    Dim BelowLCL As Boolean = False
                    Dim dtime As String = ""
                    While dr.Read()

                        If dr(0) Is System.DBNull.Value Then
                            dr.Close()
                            Continue For
                        Else
                            OverallData = dr(0)
                        End If

                        If dr(1) Is System.DBNull.Value Then
                            dr.Close()
                            Continue For
                        Else
                            dtime = dr(1)
                        End If
                        'Afor LCL
                        If dr(2) <> "" Then
                            AboveUCL = Convert.ToBoolean(dr(2))
                        End If
                        If dr(3) <> "" Then
                            BelowLCL = Convert.ToBoolean(dr(3))
                        End If

                        dtUCL = dr(4)
                        dtLCL = dr(5)

                        ' Points sit at the same X positions as the voltage columns, so one node's
                        ' bars stack across the axis bands.
                        ser_WS.Points.Add(intNodeCtr, OverallData)
                    End While
                    
                    ser_WS.Text = s
                    dr.Close()
                    'If Data Above or Below Threshold,make the series red
                    If AboveUCL = True Or BelowLCL = True Then
                        ser_WS.Style.Interior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.ForwardDiagonal, Color.Red, Color.Red)
                    Else
                        ser_WS.Style.Interior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.ForwardDiagonal, Color.Green, Color.Green)
                    End If

                    'Show Tooltip with series name
                    ser_WS.PointsToolTipFormat = ser_WS.Text & "; <br/> Data= " & OverallData.ToString("F01") & ";<br/>Timestamp=" & dtime

                    Chart1.CalcRegions = True
                    Chart1.ShowToolTips = True
                    Chart1.Series.Add(ser_WS)
                    ' The axis is assigned after the series is added; secYAxis must already be in
                    ' Chart1.Axes, which InitializeControlSettings ensures under the same check
                    ' box.
                    ser_WS.YAxis = secYAxis
                Next

                ' Break ranges on secYAxis start empty each request because the axis object is new
                ' per page instance.
                secYAxis.MakeBreaks = True
                MakeBreakChart_SecYAxis(dtLCL, dtUCL)
                scn.Close()
                Chart1.Series.EndUpdate()
            Catch Ex As Exception
                globalObject.Log(Ex.Message, "WGRWebApp", ModuleName)
                ErrorDisplay_Label.Text = globalObject.Error_Message
            Finally
                If scn IsNot Nothing Then
                    scn.Close()
                End If
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Resistance counterpart of AddNode_PrimYAxis, using Reading3. Its series go on terYAxis, and
    ''' a node whose series already exists is skipped.
    ''' </summary>
    Private Sub AddNode_TerYAxis()
        'Add Series/Nodes
        If SelectedNodeID_TextBox.Text = "" Then
        Else
            Chart1.Series.BeginUpdate()
            Dim intNodeCtr As Integer
            Dim dtLCL As Integer
            Dim dtNodeID As Integer
            Dim NodeIDList As List(Of Integer)
            Dim SelectStatement As String = ""
            NodeIDList = GetNodeList(SelectedNodeID_TextBox.Text)
            intNodeCtr = 0
            dtNodeID = 0
            Dim dr As System.Data.SqlClient.SqlDataReader = Nothing
            Dim scn As System.Data.SqlClient.SqlConnection = Nothing
            dtLCL = 0
            Dim dtUCL As Integer = 0

            Try
                scn = New SqlConnection(ConnectionString)
                scn.Open()

                For intNodeCtr = 0 To NodeIDList.Count - 1
                    dtNodeID = NodeIDList(intNodeCtr)
                    Dim strDESC As String = Device_Description(dtNodeID)
                    Dim s As String = ""
                    s = dtNodeID & "-" & strDESC & "_Resistance"
                    If ContainsSeries(s) > -1 Then
                        Continue For
                    End If
                    Dim ser_WS As New ChartSeries(s, ChartSeriesType.Column)
                    Dim OverallData As Double
                    ' Resistance limits come from the Nodesettings row two IDs above the reading
                    ' node (NodeID+2). For node 40, row 42 supplies them.
                    SelectStatement = "select Reading3,Timestamp,Above_UCL3,Below_LCL3,NS.UCL,NS.LCL from WTRUPSLastReadings NR  join Nodesettings NS on NS.NodeID=NR.NodeID+2 where NR.NodeID=" & dtNodeID
                    Dim sqlCommand As New SqlCommand(SelectStatement, scn)
                    dr = sqlCommand.ExecuteReader()
                    ' Check whether reader contains data.  If not, stop adding nodes
                    If Not dr.HasRows Then
                        dr.Close()
                        sqlCommand = Nothing
                        Chart1.Series.EndUpdate()
                        Return
                    End If
                    OverallData = 0
                    Dim AboveUCL As Boolean = False
                    Dim BelowLCL As Boolean = False
                    Dim dtime As String = ""
                    While dr.Read()

                        If dr(0) Is System.DBNull.Value Then
                            dr.Close()
                            Continue For
                        Else
                            OverallData = dr(0)
                        End If

                        If dr(1) Is System.DBNull.Value Then
                            dr.Close()
                            Continue For
                        Else
                            dtime = dr(1)
                        End If
                        'Afor LCL
                        If dr(2) <> "" Then
                            AboveUCL = Convert.ToBoolean(dr(2))
                        End If
                        If dr(3) <> "" Then
                            BelowLCL = Convert.ToBoolean(dr(3))
                        End If

                        dtUCL = dr(4)
                        dtLCL = dr(5)

                        ser_WS.Points.Add(intNodeCtr, OverallData)
                    End While
                    ser_WS.Text = s
                    dr.Close()
                    'If Data Above or Below Threshold,make the series red
                    If AboveUCL = True Or BelowLCL = True Then
                        ser_WS.Style.Interior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.ForwardDiagonal, Color.Red, Color.Red)
                    Else
                        ser_WS.Style.Interior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.ForwardDiagonal, Color.Green, Color.Green)
                    End If

                    'Show Tooltip with series name
                    ser_WS.PointsToolTipFormat = ser_WS.Text & "; <br/> Data= " & OverallData.ToString("F01") & ";<br/>Timestamp=" & dtime

                    Chart1.CalcRegions = True
                    Chart1.ShowToolTips = True
                    Chart1.Series.Add(ser_WS)
                    ' Like the temperature case, this needs terYAxis registered by
                    ' InitializeControlSettings earlier in the same request.
                    ser_WS.YAxis = terYAxis
                Next

                terYAxis.MakeBreaks = True
                MakeBreakChart_TerYAxis(dtLCL, dtUCL)
                scn.Close()
                Chart1.Series.EndUpdate()
            Catch Ex As Exception
                globalObject.Log(Ex.Message, "WGRWebApp", ModuleName)
                ErrorDisplay_Label.Text = globalObject.Error_Message
            Finally
                If scn IsNot Nothing Then
                    scn.Close()
                End If
            End Try

        End If
    End Sub
#End Region

#Region "Make Break In Chart"
    ''' <summary>
    ''' Marks two one-unit gaps on the voltage axis, starting at the lower and upper control limits,
    ''' drawn as dotted black lines over yellow spacing.
    ''' </summary>
    Private Sub MakeBreakChart_PrimYAxis(ByVal LCL As Integer, ByVal UCL As Integer)

        ' BreakRanges property of ChartAxis contains a list of ranges to be broken. 
        Chart1.PrimaryYAxis.BreakRanges.BreaksMode = ChartBreaksMode.Manual

        'Breaks at the LCL and UCL values are added here.
        Chart1.PrimaryYAxis.BreakRanges.Union(New DoubleRange(LCL, LCL + 1))
        ' Union merges overlapping ranges, so equal limits (say both 12) give a single 12–13
        ' break.
        Chart1.PrimaryYAxis.BreakRanges.Union(New DoubleRange(UCL, UCL + 1))

        'Look of break while chart is drawn.
        Chart1.PrimaryYAxis.BreakInfo.LineType = ChartBreakLineType.Straight

        ' The spacing between break lines is 2. 
        Chart1.PrimaryYAxis.BreakInfo.LineSpacing = 2
        Chart1.PrimaryYAxis.BreakInfo.LineColor = Color.Black
        Chart1.PrimaryYAxis.BreakInfo.LineWidth = 1
        Chart1.PrimaryYAxis.BreakInfo.LineStyle = System.Drawing.Drawing2D.DashStyle.Dot


        'This color will signify the broken space. 
        Chart1.PrimaryYAxis.BreakInfo.SpacingColor = Color.Yellow


    End Sub

    ''' <summary>
    ''' Same break layout as the voltage axis but on secYAxis, with blue spacing so the temperature
    ''' band's breaks are told apart.
    ''' </summary>
    Private Sub MakeBreakChart_SecYAxis(ByVal LCL As Integer, ByVal UCL As Integer)

        ' BreakRanges property of ChartAxis contains a list of ranges to be broken. 
        secYAxis.BreakRanges.BreaksMode = ChartBreaksMode.Manual

        'Breaks at the LCL and UCL values are added here.
        secYAxis.BreakRanges.Union(New DoubleRange(LCL, LCL + 1))
        secYAxis.BreakRanges.Union(New DoubleRange(UCL, UCL + 1))

        'Look of break while chart is drawn.
        secYAxis.BreakInfo.LineType = ChartBreakLineType.Straight

        ' The spacing between break lines is 2. 
        secYAxis.BreakInfo.LineSpacing = 2
        secYAxis.BreakInfo.LineColor = Color.Black
        secYAxis.BreakInfo.LineWidth = 1
        secYAxis.BreakInfo.LineStyle = System.Drawing.Drawing2D.DashStyle.Dot


        'This color will signify the broken space. 
        secYAxis.BreakInfo.SpacingColor = Color.Blue

    
    End Sub

    ''' <summary>
    ''' Same break layout on terYAxis, with sandy-brown spacing for the resistance band.
    ''' </summary>
    Private Sub MakeBreakChart_TerYAxis(ByVal LCL As Integer, ByVal UCL As Integer)

        ' BreakRanges property of ChartAxis contains a list of ranges to be broken. 
        terYAxis.BreakRanges.BreaksMode = ChartBreaksMode.Manual

        'Breaks at the LCL and UCL values are added here.
        terYAxis.BreakRanges.Union(New DoubleRange(LCL, LCL + 1))
        terYAxis.BreakRanges.Union(New DoubleRange(UCL, UCL + 1))

        'Look of break while chart is drawn.
        terYAxis.BreakInfo.LineType = ChartBreakLineType.Straight

        ' The spacing between break lines is 2. 
        terYAxis.BreakInfo.LineSpacing = 2
        terYAxis.BreakInfo.LineColor = Color.Black
        terYAxis.BreakInfo.LineWidth = 1
        terYAxis.BreakInfo.LineStyle = System.Drawing.Drawing2D.DashStyle.Dot


        'This color will signify the broken space. 
        terYAxis.BreakInfo.SpacingColor = Color.SandyBrown


    End Sub
#End Region

#Region "FormatAxisLabel"
    ''' <summary>
    ''' Replaces horizontal-axis labels with dates, but only when the series with the most points is
    ''' backed by a ChartOversizedDataBindModel. In every other case the default label is kept.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Chart.ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If e.AxisOrientation = ChartOrientation.Horizontal Then
            If Chart1.Series.Count = 0 Then
                Return
            End If

            'getting lables according to TickLabelInterval on the basis of 
            ' maximum point serries.
            Dim MaxSeriesCount As Integer = Chart1.Series.Count
            Dim XIndex As Integer
            Dim maxCount As Integer = 0
            Dim seriesIndex As Integer = 0
            ' Ties keep the earlier series, since only a strictly larger count replaces the
            ' choice.
            For XIndex = 0 To MaxSeriesCount - 1
                If Chart1.Series(XIndex).Points.Count > maxCount Then
                    maxCount = Chart1.Series(XIndex).Points.Count
                    seriesIndex = XIndex
                End If
            Next

            ' TryCast gives Nothing for any other model type, and the handler then returns without
            ' touching the label.
            Dim Model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(seriesIndex).SeriesModel, ChartImportData.ChartOversizedDataBindModel)


            If Model Is Nothing Then
                Return
            End If

            ' Fix truncates the axis value toward zero to get the point index, so 2.7 reads point
            ' 2.
            Dim currentIndex As Integer = Fix(e.Value)
            Dim currentDate As DateTime = DateTime.FromOADate(e.Value)
            Dim dtDate As DateTime

            ' Inside the model, the label is the point's own X value read as a date. Past the end,
            ' the raw axis value is read as an OLE Automation date instead.
            If currentIndex < Model.Count Then
                dtDate = CDate(Model.GetXData(currentIndex))

                e.Label = GetFormattedLabelText(dtDate)
            Else
                e.Label = GetFormattedLabelText(currentDate)
            End If
            ' Marks the label as supplied so the chart does not format it again.
            e.Handled = True
        End If
    End Sub

    Private Sub InitChartBasedOnModel(ByVal model As ChartImportData.ChartOversizedDataBindModel)
        Try
        Catch ex As System.Exception
            globalObject.Log(ex.Message, "WGRWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Builds a per-point tooltip of series text, the point's X date and its first Y value to one
    ''' decimal, read from a ChartOversizedDataBindModel. The DirectCast throws for any other model,
    ''' and that exception is logged and shown in the error label.
    ''' </summary>
    Private Sub series_PrepareStyle_PrimYAxis(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)
        Try
            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            Dim Model As ChartImportData.ChartOversizedDataBindModel = DirectCast(series.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            'suppress the default behavior
            series.PointsToolTipFormat = "{2}"
            If Not args Is Nothing Then
                ' The point index in args selects both the date and the Y values, so the tooltip
                ' matches the point being styled.
                Dim X As Date = CDate(Model.GetXData(args.Index))
                Dim Y As Double() = Model.GetY(args.Index)
                Dim y0 As Double = Y(0)
                args.Style.ToolTip = series.Text & "<br/> Timestamp= " & GetFormattedLabelText(X) & "; <br/> Data= " & y0.ToString("F01")
            End If
            args.Handled = True
        Catch ex As System.Exception
            globalObject.Log(ex.Message, "WGRWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Single point of date formatting for axis labels and tooltips; ToString() uses the current
    ''' culture's default date and time pattern.
    ''' </summary>
    Private Function GetFormattedLabelText(ByVal dtX As DateTime) As String
        Return dtX.ToString()
    End Function
#End Region

#Region "ContainsSeries"
    ''' <summary>
    ''' Linear search by series name; returns the first matching index, or -1 when none matches.
    ''' </summary>
    Private Function ContainsSeries(ByVal SeriesName As String) As Int32
        For Count As Integer = 0 To Chart1.Series.Count - 1
            If Chart1.Series(Count).Name = SeriesName Then
                Return Count
            End If
        Next
        Return -1
    End Function
#End Region

#Region "Add_Button Click Sub"
    ''' <summary>
    ''' The redraw on a click comes from Page_Load of the same postback, which runs before this
    ''' handler; the assignment repeats the field's starting value.
    ''' </summary>
    Protected Sub Add_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Add_Button.Click
        UpdateGraph = True
        globalObject.Log("Enter Add_Button_Click()", "WGRWebApp", ModuleName)
    End Sub
#End Region

#Region "Clear All Graph"
    ''' <summary>
    ''' Empties the series collection one entry at a time from the front.
    ''' </summary>
    Private Sub ClearAllGraph()
        Dim iSeriesCount As Integer
        ' A VB For evaluates its upper bound once, so removing index 0 Count times removes every
        ' series even as the collection shrinks.
        For iSeriesCount = 0 To Chart1.Series.Count - 1
            Chart1.Series.RemoveAt(0)
        Next iSeriesCount

    End Sub
#End Region

#Region "Reset Graph"

    Private Sub ResetGraph()
    End Sub
#End Region

#Region "GetNodeList"
    ''' <summary>
    ''' Parses text such as "3,5-7,9" into distinct IDs in first-seen order: 3, 5, 6, 7, 9. Empty
    ''' text gives an empty list, and any unparsable part makes the whole call return Nothing.
    ''' </summary>
    Function GetNodeList(ByVal NodeString As String) As List(Of Int32)
        Dim NodeList As New List(Of Int32)
        Try
            ' Comma-separated input: each piece is either a single ID or an inclusive "low-high"
            ' range.
            If NodeString.Contains(",") Then
                Dim Ranges() As String = NodeString.Split(",")
                For i As Integer = 0 To Ranges.Length - 1
                    If (Ranges(i).Contains("-")) Then
                        Dim Nodes() As String = Ranges(i).Split("-")
                        ' Ranges are inclusive and ascending only; "7-5" adds nothing, and a piece
                        ' like "5-" throws on the empty upper bound.
                        For j As Integer = CInt(Nodes(0)) To CInt(Nodes(1))
                            If Not NodeList.Contains(j) Then
                                NodeList.Add(j)
                            End If
                        Next
                    Else
                        ' Empty pieces, such as the one left by a trailing comma, are skipped.
                        If Ranges(i) = "" Then
                            Continue For
                        End If
                        If Not NodeList.Contains(CInt(Ranges(i))) Then
                            ' The string piece is converted to Int32 implicitly here, the same
                            ' value checked just above.
                            NodeList.Add(Ranges(i))
                        End If

                    End If
                Next
            ElseIf (NodeString.Contains("-")) Then
                ' A lone range without commas, for example "5-7", gives 5, 6, 7.
                Dim Nodes() As String = NodeString.Split("-")
                For j As Integer = CInt(Nodes(0)) To CInt(Nodes(1))
                    If Not NodeList.Contains(j) Then
                        NodeList.Add(j)
                    End If
                Next
            Else
                ' Exit Try skips the Add, so empty text returns the empty list rather than failing
                ' on CInt.
                If NodeString = "" Then
                    Exit Try
                End If
                NodeList.Add(CInt(NodeString))

            End If
        Catch ex As Exception
            globalObject.Log("GetNodeList() Error;" + ex.Message, "WGRWebApp", ModuleName)
            ' Callers receive Nothing here, not an empty list, and the AddNode_* methods fail on
            ' it inside their own Catch.
            Return Nothing
        End Try
        Return NodeList
    End Function
#End Region
End Class
