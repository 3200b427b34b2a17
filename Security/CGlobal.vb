Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.Hosting

Namespace WGRDataCollectionSvc

    ''' <summary>
    ''' Shared helpers of the pages: logging, the event log and the node settings in WGRData.
    ''' </summary>
    Public Class CGlobal

        Public Structure NodeInfo
            Dim NodeID As Integer
            Dim Precision As Integer
            Dim NodeDetail As String
            Dim MaxValue As Decimal
            Dim MinValue As Decimal
            Dim NodeConfigDetail As String
        End Structure

        Const EventSource As String = "WGRWebApp"

        ''' <summary>
        ''' The text that a page shows after a failure; the details go to the log.
        ''' </summary>
        Public Error_Message As String = "Unable to load the data. Please try again."

        Private ReadOnly ConnectionString As String = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString

        ''' <summary>
        ''' Appends a timestamped line to the log named logName, in the folder that the LogFolder
        ''' setting names.
        ''' </summary>
        Public Sub Log(ByVal Message As String, ByVal LogName As String, ByVal ModuleName As String)
            Try
                Dim folder As String = HostingEnvironment.MapPath(ConfigurationManager.AppSettings("LogFolder"))
                Directory.CreateDirectory(folder)
                SyncLock GetType(CGlobal)
                    File.AppendAllText(Path.Combine(folder, LogName & ".log"), _
                        Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & ModuleName & " " & Message & Environment.NewLine)
                End SyncLock
            Catch ex As Exception
                WriteToEventLog(ex.Message, EventLogEntryType.Error)
            End Try
        End Sub

        Public Sub WriteToEventLog(ByVal Message As String, ByVal EntryType As EventLogEntryType)
            Try
                EventLog.WriteEntry(EventSource, Message, EntryType)
            Catch ex As Exception
            End Try
        End Sub

        Public Function GetNodeInfoListFromDB() As NodeInfo()
            Dim Nodes As New List(Of NodeInfo)
            Using cn As New SqlConnection(ConnectionString)
                cn.Open()
                Dim cmd As New SqlCommand("SELECT NodeID, [Precision], NodeDetail, MaxValue, MinValue, NodeConfigDetail FROM Nodesettings ORDER BY NodeID", cn)
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        Dim Node As New NodeInfo
                        Node.NodeID = dr(0)
                        Node.Precision = dr(1)
                        Node.NodeDetail = If(dr.IsDBNull(2), "", dr(2))
                        Node.MaxValue = If(dr.IsDBNull(3), 0, dr(3))
                        Node.MinValue = If(dr.IsDBNull(4), 0, dr(4))
                        Node.NodeConfigDetail = If(dr.IsDBNull(5), "", dr(5))
                        Nodes.Add(Node)
                    End While
                End Using
            End Using
            Return Nodes.ToArray()
        End Function

        Public Function GetNodeIDListFromDB() As List(Of Integer)
            Return New List(Of Integer)(Array.ConvertAll(GetNodeInfoListFromDB(), Function(Node) Node.NodeID))
        End Function

        ''' <summary>
        ''' The node's sample rate in seconds, or 0 for a node that is not in Nodesettings.
        ''' </summary>
        Public Sub GetNodeSampleRate(ByVal NodeID As Integer, ByRef SampleRate As Integer)
            SampleRate = 0
            Using cn As New SqlConnection(ConnectionString)
                cn.Open()
                Dim cmd As New SqlCommand("SELECT SampleRate FROM Nodesettings WHERE NodeID = @NodeID", cn)
                cmd.Parameters.AddWithValue("@NodeID", NodeID)
                Dim Rate As Object = cmd.ExecuteScalar()
                If Rate IsNot Nothing AndAlso Rate IsNot DBNull.Value Then
                    SampleRate = Rate
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Finds the UPS battery nodes (those with a WTRUPSLastReadings row) whose description is in
        ''' Descriptions, a list such as 'UPS1_Bank1_Battery1','UPS1_Bank1_Battery2', or all of them
        ''' for "ALL". Fills Device_Description with their descriptions and returns their IDs, each
        ''' behind a comma (",40,43"), or Nothing when none matches.
        ''' </summary>
        Public Function GetNodeIDListFromDescription(ByVal Descriptions As String, ByRef Device_Description As Dictionary(Of Int32, String)) As String
            Dim NodeIDs As New System.Text.StringBuilder
            Using cn As New SqlConnection(ConnectionString)
                cn.Open()
                Dim cmd As New SqlCommand("", cn)
                Dim SQL As String = "SELECT NS.NodeID, NS.description FROM Nodesettings NS JOIN WTRUPSLastReadings NR ON NR.NodeID = NS.NodeID"
                If Descriptions <> "ALL" Then
                    Dim Names() As String = Descriptions.Split(","c)
                    For Idx As Integer = 0 To Names.Length - 1
                        Names(Idx) = Names(Idx).Trim().Trim("'"c)
                        cmd.Parameters.AddWithValue("@d" & Idx, Names(Idx))
                        Names(Idx) = "@d" & Idx
                    Next
                    SQL &= " WHERE NS.description IN (" & String.Join(",", Names) & ")"
                End If
                cmd.CommandText = SQL & " ORDER BY NS.NodeID"
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        Device_Description(dr(0)) = If(dr.IsDBNull(1), "", dr(1))
                        NodeIDs.Append("," & dr(0))
                    End While
                End Using
            End Using
            If NodeIDs.Length = 0 Then
                Return Nothing
            End If
            Return NodeIDs.ToString()
        End Function

    End Class

End Namespace
