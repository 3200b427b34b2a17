' Code-behind for a page that lists node readings in GridView1, gives each row a status, and
' drives one alarm button. On load it reads the node list from the database and two limits from
' the LocalMachine Software\Cypress registry key. It then fills ServerNodeDetails with how many
' distinct non-zero readings each node had in the last two days, and queries the battery and
' excursion tables to colour Button1. As each grid row binds, its timestamp, error flags,
' control-limit flags and battery level choose one status label and row colour. The reading is
' shown as a binary word, or as a number whose decimals come from the node's configured precision
' or its value range. The export button rebinds the full grid and sends its rendered HTML as a
' downloaded .xls file.
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports WGRDataCollectionSvc
Imports System.IO
Imports System.Collections.Generic
Imports System.Diagnostics

Partial Class Default_WGR
    Inherits System.Web.UI.Page


    Dim globalObject As New CGlobal
    ''' <summary>
    ''' Reused for whichever label the row handler finds; each FindControl result replaces the
    ''' previous one.
    ''' </summary>
    Dim myLabel As New Label
    Dim EnableVerify As Boolean = False
    ''' <summary>
    ''' Maps a node ID to 1 or 2 and is filled by GetDuplicateData: 1 means the node had a single
    ''' distinct non-zero reading in the last two days, 2 means two or more, and nodes with none are
    ''' absent.
    ''' </summary>
    Dim ServerNodeDetails As New SortedDictionary(Of Integer, Integer)
    ''' <summary>
    ''' Set in Page_Load and scanned by GetNodeIDDelta and IsVerifyEnabled; if that load fails it
    ''' stays Nothing, so their loops throw, the error is logged, and they fall back to 0 or False.
    ''' </summary>
    Dim NodeList As CGlobal.NodeInfo()
    Const ModuleName As String = "Default_WGR.aspx.vb"
    ''' <summary>
    ''' Seconds without a reading after which a row counts as inactive; recomputed for every row
    ''' from that node's sample rate.
    ''' </summary>
    Dim POT As Integer = 0
    ''' <summary>
    ''' The defaults of 4 and 0 hold when the registry value is absent; Page_Load replaces them when
    ''' a value is present.
    ''' </summary>
    Dim NodeSampleIntervalCount As Integer = 4
    Dim BatteryVoltageTripLimit As Integer = 0



    ''' <summary>
    ''' Order matters: NodeList and both limits are set before GetDuplicateData and
    ''' UpdateAlarmStatus run, and the row handler also reads them. A failure at any step, such as a
    ''' missing registry key, is logged and skips every step after it.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        globalObject.Log("Enter Page_Load()", "WGRWebApp", ModuleName)
        Try
            NodeList = globalObject.GetNodeInfoListFromDB()

            Dim cypressKey As RegistryKey = _
             Registry.LocalMachine.OpenSubKey("Software\Cypress", False)
            ' GetValue gives Nothing for an absent value, which VB compares as equal to an empty
            ' string, so the default stays; a present value is converted to Integer by late
            ' binding.
            If cypressKey.GetValue("NodeSampleIntervalCount") <> "" Then
                NodeSampleIntervalCount = cypressKey.GetValue("NodeSampleIntervalCount")
            End If
            If cypressKey.GetValue("Low_Batt_Voltage_Trip_Limit") <> "" Then
                BatteryVoltageTripLimit = cypressKey.GetValue("Low_Batt_Voltage_Trip_Limit")
            End If
            cypressKey.Close()
            GetDuplicateData()
            UpdateAlarmStatus()
        Catch ex As Exception
            globalObject.Log("Page_Load() Error;" & ex.Message, "WGRWebApp", ModuleName)
        End Try
    End Sub

    Private Sub UpdateAlarmStatus()
        Dim connection As String = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString
        Dim SQL As String = ""

        Try
            Using sqlConnection As New SqlConnection(connection)
                sqlConnection.Open()
                ' The trip limit is concatenated into the SQL, and a status equal to the limit
                ' counts as low: with the default of 0, only statuses of 0 or below are flagged.
                ' Only nodes whose settings have DeviceDetail WGR are checked.
                SQL = "SELECT   CASE WHEN (dbo.LastReadings.BatteryStatus <=" & BatteryVoltageTripLimit & ") THEN 'TRUE' ELSE '' END AS BatteryExcursion from LastReadings where dbo.LastReadings.NodeID in (Select NodeID from Nodesettings where DeviceDetail='WGR') order by BatteryExcursion desc"

                Dim SqlCommand1 As New SqlCommand(SQL, sqlConnection)       'Performing SqlCommand on the sqlConnection.
                ' ExecuteScalar reads only the first column of the first row; 'TRUE' rows sort
                ' first, so any node's low battery is found. No rows gives Nothing, which does not
                ' equal "TRUE".
                If SqlCommand1.ExecuteScalar() = "TRUE" Then    'If it finds any excursions that will be returned as True else Null

                    globalObject.Log("BatteryExcursionDetect = TRUE", "WGRWebApp", ModuleName)
                    Button1.BackColor = System.Drawing.Color.Red
                    Button1.Text = "Alarm Status"
                    Button1.ToolTip = "Lower Battery"

                Else

                    globalObject.Log("BatteryExcursionDetect = FALSE", "WGRWebApp", ModuleName)
                    Button1.BackColor = System.Drawing.Color.Lime
                    Button1.Text = "Alarm Status"

                End If
                ' This runs after the battery check: an excursion makes the button red, and
                ' otherwise a red set above for a low battery stays.
                SQL = "SELECT * FROM ExcursionDetect"
                Dim SqlCommand2 As New SqlCommand(SQL, sqlConnection)       'Performing SqlCommand on the sqlConnection.
                If SqlCommand2.ExecuteScalar() = "TRUE" Then

                    Button1.BackColor = System.Drawing.Color.Red
                    Button1.Text = "Alarm Status"
                Else

                    If Button1.BackColor <> System.Drawing.Color.Red Then
                        Button1.BackColor = System.Drawing.Color.Lime
                    End If
                    Button1.Text = "Alarm Status"
                End If

                sqlConnection.Close()


            End Using
        Catch ex As Exception
            globalObject.Log("Page_Load() Error;" & ex.Message, "WGRWebApp", ModuleName)

        End Try
    End Sub

    Public Structure NodeDetails
        Dim NodeID As Integer
        Dim DataCount As Integer
        Dim Reading As Decimal

    End Structure

    ''' <summary>
    ''' Runs once per bound row, including the rebind done by Export_Button_Click; header and footer
    ''' rows are left untouched.
    ''' </summary>
    Protected Sub GridView1_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles GridView1.RowDataBound

        Dim precision As Integer
        Dim TimeStampDiff As DateTime
        Dim CurrentNode As Integer
        Dim NodeDetail As String
        Dim myBatt As Integer
        Dim DeltaTimeSec As Integer

        'Called when a row of the gridview has been bound to its data. 
        If e.Row.RowType = DataControlRowType.DataRow Then
            If DataBinder.Eval(e.Row.DataItem, "Errors") Is Nothing Then
                Exit Sub
            End If
            CurrentNode = DataBinder.Eval(e.Row.DataItem, "NodeID")
            ' -1 marks a missing battery status, so the low-battery branch further down cannot
            ' fire for that row.
            myBatt = -1
            If Not DataBinder.Eval(e.Row.DataItem, "BatteryStatus").ToString() = ("") Then
                myBatt = DataBinder.Eval(e.Row.DataItem, "BatteryStatus")
            End If

            Dim SampleRate As Integer = 0
            Dim displayInactive As Boolean = False
            globalObject.GetNodeSampleRate(CurrentNode, SampleRate)

            ' Example: a sample rate of 60 with the default count of 4 gives 240, so a timestamp
            ' 240 or more seconds old makes the row inactive. A product of zero ends the handler,
            ' leaving the row uncoloured and its reading unformatted.
            POT = SampleRate * NodeSampleIntervalCount
            If POT = 0 Then
                Exit Sub
            End If

            Dim LastTimeStamp As New Date
            LastTimeStamp = DateAndTime.Now
            'pot is to be deducted for the time stamp 
            LastTimeStamp = DateAndTime.Now.AddSeconds(-1 * POT)
            Dim timeStamp As String = (DataBinder.Eval(e.Row.DataItem, "TimeStamp")).ToString()
            ' With no timestamp, TimeStampDiff keeps DateTime's default minimum value, so the
            ' comparison below always marks the row inactive.
            If Not timeStamp = ("") Then
                TimeStampDiff = Convert.ToDateTime(DataBinder.Eval(e.Row.DataItem, "TimeStamp").ToString())
            End If

            'Compare the installed time stamp with the current time.
            If TimeStampDiff <= LastTimeStamp Then

                displayInactive = True

            End If

            Dim ErrorVal As String = ("")
            Dim ErrorValText As String = (DataBinder.Eval(e.Row.DataItem, "Error_val")).ToString()


            If Not ErrorValText = ("") Then
                ErrorVal = DataBinder.Eval(e.Row.DataItem, "Error_val")
            End If

            ' Checks run in priority order and only the first match applies: no data, inactive,
            ' error, below or above a control limit, then low battery. A label is rewritten only
            ' while it still reads OK, so any other text it was bound with stays. Cell 2 showing
            ' &nbsp; is how an empty bound value renders, and it is taken as no data.
            If e.Row.Cells.Item(2).Text = "&nbsp;" Then
                myLabel = CType(e.Row.FindControl("lblError"), Label)
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "No Data"
                    End If
                End If
                e.Row.BackColor = System.Drawing.Color.LightGray
            ElseIf displayInactive = True Then
                myLabel = CType(e.Row.FindControl("lblError"), Label)
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Inactive"
                    End If
                End If
                e.Row.BackColor = System.Drawing.Color.LightBlue
            ElseIf DataBinder.Eval(e.Row.DataItem, "Errors").ToString = ("ERROR") Then
                myLabel = CType(e.Row.FindControl("lblError"), Label)
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Error-" + ErrorVal
                    End If
                End If
                e.Row.BackColor = System.Drawing.Color.LightPink
            ElseIf DataBinder.Eval(e.Row.DataItem, "Below_LCL").ToString = ("TRUE") Then
                myLabel = CType(e.Row.FindControl("lblError"), Label)
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Lower Ctl Limit"
                    End If
                End If
                e.Row.BackColor = System.Drawing.Color.PeachPuff
            ElseIf (DataBinder.Eval(e.Row.DataItem, "Above_UCL").ToString = ("TRUE")) Then
                myLabel = CType(e.Row.FindControl("lblError"), Label)
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Upper Ctl Limit"
                    End If
                End If
                e.Row.BackColor = System.Drawing.Color.PeachPuff
            ElseIf Not (myBatt = -1) And (myBatt <= BatteryVoltageTripLimit) Then
                ' Reached only when myBatt is not -1 and the status is at or below the trip limit.
                myLabel = CType(e.Row.FindControl("lblError"), Label)
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Low Battery"
                    End If
                End If
                e.Row.BackColor = System.Drawing.Color.Yellow
            End If

            ' A null reading leaves the reading label as it was bound.
            If DataBinder.Eval(e.Row.DataItem, "Reading") Is DBNull.Value Then
                Exit Sub
            End If
            ' Both values are reset first because GetNodeIDDelta changes them only when it finds
            ' the node in NodeList; an unknown node therefore keeps precision 0 and is shown as a
            ' whole number.
            precision = 0
            NodeDetail = ""
            DeltaTimeSec = GetNodeIDDelta(DataBinder.Eval(e.Row.DataItem, "NodeID"), precision, NodeDetail)

            If NodeDetail = "BINARY-T/F" Then

                ' Binary node types show a word instead of a number, and any reading above 0 is
                ' the true, on or active state.
                myLabel = CType(e.Row.FindControl("lblReading"), Label)
                If myLabel IsNot Nothing Then
                    If DataBinder.Eval(e.Row.DataItem, "Reading") > 0 Then
                        myLabel.Text = "TRUE"
                    Else
                        myLabel.Text = "FALSE"
                    End If
                End If

            ElseIf NodeDetail = "BINARY-O/O" Then

                myLabel = CType(e.Row.FindControl("lblReading"), Label)
                If myLabel IsNot Nothing Then
                    If DataBinder.Eval(e.Row.DataItem, "Reading") > 0 Then
                        myLabel.Text = "ON"
                    Else
                        myLabel.Text = "OFF"
                    End If
                End If

            ElseIf NodeDetail = "BINARY-A/I" Then

                myLabel = CType(e.Row.FindControl("lblReading"), Label)
                If myLabel IsNot Nothing Then
                    If DataBinder.Eval(e.Row.DataItem, "Reading") > 0 Then
                        myLabel.Text = "ACTIVE"
                    Else
                        myLabel.Text = "INACTIVE"
                    End If
                End If

                'check for change delta and now set precision accordingly
            ElseIf precision <> -1 Then
                ' A precision other than -1 from the node's settings is used directly as the
                ' number of decimals.
                myLabel = CType(e.Row.FindControl("lblReading"), Label)
                If myLabel IsNot Nothing Then
                    myLabel.Text = FormatNumber(DataBinder.Eval(e.Row.DataItem, "Reading"), precision)
                End If

            ElseIf (DeltaTimeSec > 999) Then
                ' With precision -1 the decimals follow the node's value range: above 999 gives a
                ' whole number (CInt rounds halves to even), above 99 one decimal, above 9 two,
                ' otherwise three. Example: max 150 and min 20 give a delta of 130, so one
                ' decimal.
                myLabel = CType(e.Row.FindControl("lblReading"), Label)
                If myLabel IsNot Nothing Then
                    myLabel.Text = CInt(DataBinder.Eval(e.Row.DataItem, "Reading"))
                End If

            ElseIf (DeltaTimeSec > 99) Then
                myLabel = CType(e.Row.FindControl("lblReading"), Label)
                If myLabel IsNot Nothing Then
                    myLabel.Text = FormatNumber(DataBinder.Eval(e.Row.DataItem, "Reading"), 1)
                End If

            ElseIf (DeltaTimeSec > 9) Then
                myLabel = CType(e.Row.FindControl("lblReading"), Label)
                If myLabel IsNot Nothing Then
                    myLabel.Text = FormatNumber(DataBinder.Eval(e.Row.DataItem, "Reading"), 2)
                End If

            Else
                myLabel = CType(e.Row.FindControl("lblReading"), Label)
                If myLabel IsNot Nothing Then
                    myLabel.Text = FormatNumber(DataBinder.Eval(e.Row.DataItem, "Reading"), 3)
                End If

            End If


        End If
    End Sub

    ''' <summary>
    ''' Takes the first NodeList entry with this ID, passes its precision and detail back through
    ''' the ByRef parameters, and returns max minus min, with the decimal difference rounded to
    ''' Integer. When the node is absent or the list cannot be read, it returns 0 and leaves the
    ''' parameters unchanged.
    ''' </summary>
    Private Function GetNodeIDDelta(ByVal NodeID As Integer, ByRef Precision As Integer, ByRef NodeDetail As String) As Integer
        Dim I As Integer
        Dim MaxValue As Decimal
        Dim MinValue As Decimal
        Dim Delta As Integer

        Try
            I = 0
            For I = 0 To (NodeList.Length - 1)
                If NodeID = NodeList(I).NodeID Then
                    Precision = NodeList(I).Precision
                    NodeDetail = NodeList(I).NodeDetail
                    MaxValue = NodeList(I).MaxValue
                    MinValue = NodeList(I).MinValue

                    Delta = MaxValue - MinValue
                    Return Delta
                End If
            Next
        Catch ex As Exception
            globalObject.Log("GetNodeIDDelta() Error;" & ex.Message, "WGRWebApp", ModuleName)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' True when a NodeList entry with this ID has a config detail containing EnableVerify=True,
    ''' matched case-sensitively; entries with the same ID but without the setting do not stop the
    ''' search. Errors are logged and give False.
    ''' </summary>
    Private Function IsVerifyEnabled(ByVal NodeID As Integer) As Boolean
        Dim I As Integer

        Try
            I = 0
            For I = 0 To (NodeList.Length - 1)
                If NodeID = NodeList(I).NodeID Then
                    If Not NodeList(I).NodeConfigDetail = ("") And (NodeList(I).NodeConfigDetail.Contains("EnableVerify=True")) Then
                        Return True

                    End If
                End If
            Next
        Catch ex As Exception
            globalObject.Log("IsVerifyEnabled() Error;" & ex.Message, "WGRWebApp", ModuleName)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The result depends only on the entry for NodeID. It is True when that entry is 1, meaning
    ''' one distinct non-zero reading in the window GetDuplicateData uses. It is False when the
    ''' entry is 2, when the node is absent, or when the map is empty.
    ''' </summary>
    Private Function IsDuplicate(ByVal NodeID As Integer) As Boolean
        Dim Idx As Integer = 0

        For Idx = 0 To ServerNodeDetails.Count - 1
            If Not ServerNodeDetails.ContainsKey(NodeID) Then
                Return False
            Else
                If ServerNodeDetails(NodeID) < 2 Then
                    Return True
                End If


            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Builds one UNION ALL query with a subquery for each node ID from the database. Each subquery
    ''' groups that node's non-zero readings from the last two days by value and keeps at most two
    ''' groups, so each node yields zero, one or two rows.
    ''' </summary>
    Private Function GetDuplicateData() As Boolean

        Dim date1 As Date = Now.AddDays(-2)
        Dim date2 As Date = Now
        Try
            Dim NodeListDB As List(Of Integer) = globalObject.GetNodeIDListFromDB()
            Dim ConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString
            Dim TotalStrSQL As New System.Text.StringBuilder
            Dim Idx As Integer = 0
            Dim conn As SqlConnection
            conn = New SqlConnection(ConnectionString)
            For Idx = 0 To (NodeListDB.Count - 1)

                ' Node IDs come from an Integer list and are concatenated into the text, while the
                ' two date bounds are parameters shared by every subquery; the '0.0' test drops
                ' zero readings.
                TotalStrSQL.Append("select distinct TOP(2) count(*) datacount , nodeid, Reading " & _
                    " from dbo.Readings_EngValue where " & _
                    " timestamp between @date1 and @date2 and nodeID=" & _
                    NodeListDB(Idx) & " and Reading<>'0.0' group by Nodeid,Reading ")
                ' The separator goes only between subqueries, never after the last one.
                If Idx < (NodeListDB.Count - 1) Then
                    TotalStrSQL.Append(" union all ")
                End If
            Next


            ' Using closes the connection and its reader when the query fails too.
            Using conn
                conn.Open()

                ' With no node IDs the command text is empty, so executing it throws; the failure
                ' is logged and ServerNodeDetails stays empty.
                Dim com As New SqlCommand(TotalStrSQL.ToString(), conn)
                com.Parameters.AddWithValue("@date1", date1)
                com.Parameters.AddWithValue("@date2", date2)
                Dim dr As SqlDataReader
                'here we are creating the sqlreader object and passing in the data from the command.
                dr = com.ExecuteReader()
                While dr.Read()
                    ' Column 1 is the node ID: a node's first row stores 1, and a second row for
                    ' the same node raises it to 2.
                    If ServerNodeDetails.ContainsKey(dr(1)) = True Then
                        ServerNodeDetails(dr(1)) = 2
                    Else
                        ServerNodeDetails.Add(dr(1), 1)
                    End If
                End While
                conn.Close()
            End Using


        Catch ex As Exception
            globalObject.Log("GetDuplicateData() Error;" & ex.Message, "WGRWebApp", ModuleName)

        End Try

    End Function
    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete

        globalObject.Log("Enter Page_LoadComplete()", "WGRWebApp", ModuleName)

    End Sub

    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", "WGRWebApp", ModuleName)
        Try
            ' Paging is turned off and the grid rebound so the export holds every row; RowDataBound
            ' runs again, so the status labels and row colours are exported too.
            GridView1.AllowPaging = False
            GridView1.DataBind()
            ' The response is cleared so that only the rendered grid is sent, as an .xls
            ' attachment containing the grid's HTML table.
            Response.Clear()
            Response.AddHeader("content-disposition", "attachment;filename=FileName.xls")
            Response.Charset = ""
            Response.ContentType = "application/vnd.xls"
            Dim stringWrite As New StringWriter()
            Dim htmlWrite As New HtmlTextWriter(stringWrite)
            GridView1.RenderControl(htmlWrite)
            Response.Write(stringWrite.ToString())
            ' Response.End stops the request once the HTML is written, so no page markup follows
            ' the grid.
            Response.End()
            globalObject.Log("exit Export_Button_Click()", "WGRWebApp", ModuleName)

        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            globalObject.Log(ex.Message, "WGRWebApp", ModuleName)
        End Try

        globalObject.Log("Exit Export_Button_Click()", "WGRWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Left empty so that RenderControl can render GridView1 outside the page's server form without
    ''' the page raising an exception.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub

End Class
