' SqlServerStandIn: a stand-in for Microsoft SQL Server for this project's development and tests,
' keeping data in SQLite. This part is one client connection: TDS 7.4 packets in and out
' (PRELOGIN, LOGIN7, SQL batch, RPC sp_executesql), statements run in SQLite, results as TDS tokens.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' Statements from every session run one at a time under one lock on the shared SQLite connection
''' (RunStatement), unlike SQL Server, which runs sessions concurrently, so timing and blocking seen
''' here say nothing about the real server.
''' </summary>
Class TdsSession
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)
    ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

    Private ReadOnly client As TcpClient
    Private ReadOnly net As NetworkStream
    Private packetSize As Integer = 4096
    Private ReadOnly outBuf As New MemoryStream()
    Private ReadOnly w As BinaryWriter
    Private inBuf As Byte()
    Private pos As Integer

    Sub New(c As TcpClient)
        client = c
        net = c.GetStream()
        w = New BinaryWriter(outBuf)
    End Sub

    Sub Run()
        Try
            Do
                Dim type As Integer
                If Not ReadMessage(type) Then Exit Do
                Try
                    Select Case type
                        Case 18 : PreLogin()
                        Case 16 : Login()
                        Case 1
                            pos = BitConverter.ToInt32(inBuf, 0) ' skip ALL_HEADERS
                            Execute(Encoding.Unicode.GetString(inBuf, pos, inBuf.Length - pos), Nothing, False)
                        Case 3 : Rpc()
                        Case 7 : Done(&HFD, &H20, 0, 0) ' attention
                        ' Transaction manager requests get only a bare DONE and begin, commit or
                        ' roll back nothing, unlike SQL Server, so client transactions have no
                        ' effect on what SQLite stores.
                        Case Else : Done(&HFD, 0, 0, 0)   ' transaction manager and the rest
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    outBuf.SetLength(0)
                    ErrorToken(ex.Message)
                    Done(&HFD, 2, 0, 0)
                End Try
                If outBuf.Length > 0 Then Send()
            Loop
        Catch ex As IOException
        Finally
            client.Close()
        End Try
    End Sub

    ' ---- packets ----

    Function ReadMessage(ByRef type As Integer) As Boolean
        Dim data As New MemoryStream()
        Dim hdr(7) As Byte
        Do
            If Not ReadFull(hdr, 8) Then Return False
            type = hdr(0)
            Dim body(hdr(2) * 256 + hdr(3) - 9) As Byte
            If Not ReadFull(body, body.Length) Then Return False
            data.Write(body, 0, body.Length)
        Loop Until (hdr(1) And 1) = 1
        inBuf = data.ToArray()
        pos = 0
        Return True
    End Function

    Function ReadFull(buf As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim k = net.Read(buf, got, n - got)
            If k <= 0 Then Return False
            got += k
        End While
        Return True
    End Function

    ' Sends what is in outBuf as a tabular result, in packets of the agreed size, EOM on the last.
    Sub Send()
        Dim data = outBuf.ToArray()
        outBuf.SetLength(0)
        Dim off = 0, id = 1
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - off)
            Dim pkt(n + 7) As Byte
            pkt(0) = 4
            pkt(1) = If(off + n >= data.Length, 1, 0)
            pkt(2) = (n + 8) >> 8
            pkt(3) = (n + 8) And 255
            pkt(6) = id And 255
            Array.Copy(data, off, pkt, 8, n)
            net.Write(pkt, 0, pkt.Length)
            off += n
            id += 1
        Loop While off < data.Length
    End Sub

    ' ---- writing tokens ----

    Sub U8(v As Integer)
        w.Write(CByte(v And 255))
    End Sub

    Sub U16(v As Integer)
        w.Write(CUShort(v And &HFFFF))
    End Sub

    Sub BStr(s As String)
        U8(s.Length)
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ' Writes a token and a length placeholder; Finish fills the length in.
    Function Begin(token As Integer) As Long
        U8(token)
        U16(0)
        Return outBuf.Position
    End Function

    Sub Finish(start As Long)
        Dim p = outBuf.Position
        outBuf.Position = start - 2
        U16(CInt(p - start))
        outBuf.Position = p
    End Sub

    Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        U8(token)
        U16(status)
        U16(curCmd)
        w.Write(count)
    End Sub

    ''' <summary>
    ''' Every failure goes out as error number 50000 with severity 16 and the SQLite message text,
    ''' whereas SQL Server sends the number, severity and message of the actual error, so code that
    ''' checks SqlException.Number sees only 50000 here.
    ''' </summary>
    Sub ErrorToken(msg As String)
        If msg.Length > 4000 Then msg = msg.Substring(0, 4000)
        Dim s = Begin(&HAA)
        w.Write(50000)
        U8(1)  ' state
        U8(16) ' class
        U16(msg.Length)
        w.Write(Encoding.Unicode.GetBytes(msg))
        BStr("SqlServerStandIn")
        BStr("")
        w.Write(1)
        Finish(s)
    End Sub

    Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Dim s = Begin(&HE3)
        U8(type)
        BStr(newValue)
        BStr(oldValue)
        Finish(s)
    End Sub

    ' ---- login ----

    Sub PreLogin()
        ' VERSION, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT, MARS off
        Dim tokens = {0, 1, 2, 4}
        ' The reply always reports encryption as not supported, so the connection stays
        ' unencrypted, whereas SQL Server can negotiate TLS at this step.
        Dim values = {New Byte() {14, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim off = tokens.Length * 5 + 1
        For i = 0 To tokens.Length - 1
            U8(tokens(i))
            U8(off >> 8) : U8(off)
            U8(0) : U8(values(i).Length)
            off += values(i).Length
        Next
        U8(&HFF)
        For Each v In values
            w.Write(v)
        Next
    End Sub

    ''' <summary>
    ''' Any login is accepted: the user name and password in LOGIN7 are never read, and the session
    ''' is always switched to WGRData whatever database the client asked for, unlike SQL Server,
    ''' which checks the credentials and opens the requested database.
    ''' </summary>
    Sub Login()
        Dim size = BitConverter.ToInt32(inBuf, 8)
        If size < 512 Then size = 4096
        EnvChange(1, "WGRData", "master")
        Dim s = Begin(&HE3)
        U8(7) : U8(5) : w.Write(Collation) : U8(0)
        Finish(s)
        s = Begin(&HAD) ' LOGINACK
        U8(1)
        w.Write(New Byte() {&H74, 0, 0, 4})
        BStr("Microsoft SQL Server")
        w.Write(New Byte() {14, 0, 0, 0})
        Finish(s)
        EnvChange(4, size.ToString(Inv), packetSize.ToString(Inv))
        Done(&HFD, 0, 0, 0)
        Send()
        packetSize = size
    End Sub

    ' ---- reading requests ----

    Function R8() As Integer
        pos += 1
        Return inBuf(pos - 1)
    End Function

    Function R16() As Integer
        pos += 2
        Return BitConverter.ToUInt16(inBuf, pos - 2)
    End Function

    Function R32() As Integer
        pos += 4
        Return BitConverter.ToInt32(inBuf, pos - 4)
    End Function

    Function RStr(chars As Integer) As String
        pos += chars * 2
        Return Encoding.Unicode.GetString(inBuf, pos - chars * 2, chars * 2)
    End Function

    Function RBytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(inBuf, pos, b, 0, n)
        pos += n
        Return b
    End Function

    ' RPC: only sp_executesql (statement, parameter declarations, then the named parameters).
    Sub Rpc()
        pos = BitConverter.ToInt32(inBuf, 0) ' skip ALL_HEADERS
        Dim nameLen = R16()
        Dim name = "", procId = 0
        If nameLen = &HFFFF Then procId = R16() Else name = RStr(nameLen)
        R16() ' option flags
        If procId <> 10 AndAlso Not name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Throw New NotSupportedException("Only sp_executesql is supported, not " & If(name = "", "procedure " & procId, name))
        End If
        Dim names As New List(Of String), values As New List(Of Object)
        While pos < inBuf.Length
            names.Add(RStr(R8()))
            R8() ' status flags
            values.Add(ReadValue())
        End While
        Dim ps As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i = 2 To values.Count - 1
            ps(names(i)) = values(i)
        Next
        Execute(CStr(values(0)), ps, True)
    End Sub

    ' Reads TYPE_INFO and a value; dates come back as text in DateFormat, numbers as Long or Double.
    Function ReadValue() As Object
        Dim t = R8(), len = 0, scale = 0
        Select Case t
            Case &H1F : Return DBNull.Value                        ' NULL
            Case &H30, &H32 : len = 1                              ' INT1, BIT
            Case &H34 : len = 2                                    ' INT2
            Case &H38, &H3A, &H3B, &H7A : len = 4                  ' INT4, DATETIM4, FLT4, MONEY4
            Case &H7F, &H3D, &H3E, &H3C : len = 8                  ' INT8, DATETIME, FLT8, MONEY
            Case &H26, &H68, &H6D, &H6E, &H6F : R8() : len = R8()  ' INTN, BITN, FLTN, MONEYN, DATETIMN
            Case &H6A, &H6C : R8() : R8() : scale = R8() : len = R8() ' DECIMALN, NUMERICN
            Case &H28 : len = R8()                                 ' DATEN
            Case &H2A : scale = R8() : len = R8()                  ' DATETIME2N
            Case &HE7, &HEF, &HA7, &HAF                            ' NVARCHAR, NCHAR, VARCHAR, CHAR
                Dim max = R16()
                pos += 5 ' collation
                Dim bytes As Byte()
                If max = &HFFFF Then
                    bytes = ReadPlp()
                Else
                    Dim n = R16()
                    bytes = If(n = &HFFFF, Nothing, RBytes(n))
                End If
                If bytes Is Nothing Then Return DBNull.Value
                Return If(t >= &HE7, Encoding.Unicode, Ansi).GetString(bytes)
            Case &H63, &H23                                         ' NTEXT, TEXT
                R32()
                pos += 5
                Dim n = R32()
                If n < 0 Then Return DBNull.Value
                Return If(t = &H63, Encoding.Unicode, Ansi).GetString(RBytes(n))
            Case Else
                Throw New NotSupportedException("Unsupported parameter type 0x" & t.ToString("X2"))
        End Select
        If len = 0 Then Return DBNull.Value
        Dim p = pos
        pos += len
        Select Case t
            Case &H30, &H32, &H34, &H38, &H7F, &H26, &H68
                Select Case len
                    Case 1 : Return CLng(inBuf(p))
                    Case 2 : Return CLng(BitConverter.ToInt16(inBuf, p))
                    Case 4 : Return CLng(BitConverter.ToInt32(inBuf, p))
                    Case Else : Return BitConverter.ToInt64(inBuf, p)
                End Select
            Case &H3B, &H3E, &H6D
                Return If(len = 4, CDbl(BitConverter.ToSingle(inBuf, p)), BitConverter.ToDouble(inBuf, p))
            Case &H3C, &H7A, &H6E
                If len = 4 Then Return BitConverter.ToInt32(inBuf, p) / 10000.0
                Return ((CLng(BitConverter.ToInt32(inBuf, p)) << 32) Or BitConverter.ToUInt32(inBuf, p + 4)) / 10000.0
            Case &H3A, &H3D, &H6F
                Dim d As New DateTime(1900, 1, 1)
                If len = 4 Then
                    d = d.AddDays(BitConverter.ToUInt16(inBuf, p)).AddMinutes(BitConverter.ToUInt16(inBuf, p + 2))
                Else
                    d = d.AddDays(BitConverter.ToInt32(inBuf, p)).AddMilliseconds(BitConverter.ToUInt32(inBuf, p + 4) * 10.0 / 3.0)
                End If
                Return d.ToString(DateFormat, Inv)
            Case &H6A, &H6C
                Dim b(15) As Byte
                Array.Copy(inBuf, p + 1, b, 0, Math.Min(12, len - 1))
                Return CDbl(New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), inBuf(p) = 0, CByte(scale)))
            Case &H28
                Return DateOf(p).ToString(DateFormat, Inv)
            Case Else ' DATETIME2N: time in 10^-scale seconds, then the date
                Dim ticks As Long = 0
                For i = len - 4 To 0 Step -1
                    ticks = ticks * 256 + inBuf(p + i)
                Next
                For i = scale To 6
                    ticks *= 10
                Next
                Return DateOf(p + len - 3).AddTicks(ticks).ToString(DateFormat, Inv)
        End Select
    End Function

    Function DateOf(p As Integer) As DateTime
        Return New DateTime(1, 1, 1).AddDays(inBuf(p) + inBuf(p + 1) * 256 + inBuf(p + 2) * 65536)
    End Function

    Function ReadPlp() As Byte()
        pos += 8
        If BitConverter.ToInt64(inBuf, pos - 8) = -1 Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = R32()
            If n = 0 Then Exit Do
            ms.Write(inBuf, pos, n)
            pos += n
        Loop
        Return ms.ToArray()
    End Function

    ' ---- running statements ----

    ' Each statement gets its result and DONE (DONEINPROC for an RPC, then a final DONEPROC).
    ' An error ends the batch with an ERROR token and a DONE carrying the error flag.
    Sub Execute(sql As String, ps As Dictionary(Of String, Object), rpc As Boolean)
        Dim stmts = SqlText.Statements(SqlText.Translate(sql))
        For i = 0 To stmts.Count - 1
            Dim mark = outBuf.Position
            Try
                RunStatement(stmts(i), ps, If(rpc, &HFF, &HFD), If(rpc OrElse i < stmts.Count - 1, 1, 0))
            Catch ex As Exception
                outBuf.SetLength(mark)
                ErrorToken(ex.Message)
                Done(If(rpc, &HFE, &HFD), 2, 0, 0)
                Return
            End Try
        Next
        If rpc Then
            Done(&HFE, 0, 0, 0)
        ElseIf stmts.Count = 0 Then
            Done(&HFD, 0, 0, 0)
        End If
    End Sub

    Sub RunStatement(sql As String, ps As Dictionary(Of String, Object), doneToken As Integer, more As Integer)
        Dim names As New List(Of String), decl As New List(Of String), rows As New List(Of Object())
        Dim affected = 0
        SyncLock Program.DbLock
            Using cmd As New SqliteCommand(sql, Program.Db)
                If ps IsNot Nothing Then
                    For Each kv In ps
                        If sql.IndexOf(kv.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then cmd.Parameters.AddWithValue(kv.Key, kv.Value)
                    Next
                End If
                Using r = cmd.ExecuteReader()
                    For c = 0 To r.FieldCount - 1
                        names.Add(r.GetName(c))
                        decl.Add(r.GetDataTypeName(c))
                    Next
                    While r.Read()
                        Dim row(r.FieldCount - 1) As Object
                        For c = 0 To row.Length - 1
                            row(c) = r.GetValue(c)
                        Next
                        rows.Add(row)
                    End While
                    affected = r.RecordsAffected
                End Using
            End Using
        End SyncLock
        If names.Count = 0 Then
            If Regex.IsMatch(sql, "^\s*(insert|update|delete)\b", RegexOptions.IgnoreCase) Then
                Done(doneToken, more Or &H10, 0, affected)
            Else
                Done(doneToken, more, 0, 0)
            End If
            Return
        End If
        ' Column types: from the declared type, else from the first non-null value.
        Dim kinds(names.Count - 1) As Char
        For c = 0 To kinds.Length - 1
            kinds(c) = KindOf(If(decl(c), ""))
            For Each row In rows
                Dim v = row(c)
                If kinds(c) = " "c AndAlso Not IsDBNull(v) Then kinds(c) = KindOfValue(v)
                If kinds(c) = "i"c AndAlso TypeOf v Is Long AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue) Then kinds(c) = "l"c
            Next
            If kinds(c) = " "c Then kinds(c) = "s"c
        Next
        U8(&H81) ' COLMETADATA
        U16(names.Count)
        For c = 0 To kinds.Length - 1
            w.Write(0) ' user type
            U16(1)     ' nullable
            Select Case kinds(c)
                Case "i"c : U8(&H26) : U8(4)
                Case "l"c : U8(&H26) : U8(8)
                ' Decimal, numeric and money columns are sent as float and bit columns as int, so
                ' a SqlDataReader returns Double or Int32 where SQL Server would give Decimal or
                ' Boolean; a reader that calls GetDecimal or GetBoolean on such a column fails
                ' here but not against SQL Server.
                Case "f"c : U8(&H6D) : U8(8)
                Case "d"c : U8(&H6F) : U8(8)
                ' Columns of any other declared type are sent as nvarchar holding the value's
                ' text. This includes columns whose type is unknown and which hold no non-null
                ' value. SQL Server would send each column's own declared type instead.
                Case Else : U8(&HE7) : U16(8000) : w.Write(Collation)
            End Select
            BStr(names(c))
        Next
        For Each row In rows
            U8(&HD1) ' ROW
            For c = 0 To kinds.Length - 1
                Dim v = row(c)
                If IsDBNull(v) OrElse v Is Nothing Then
                    If kinds(c) = "s"c Then U16(&HFFFF) Else U8(0)
                    Continue For
                End If
                Select Case kinds(c)
                    Case "i"c : U8(4) : w.Write(Convert.ToInt32(v, Inv))
                    Case "l"c : U8(8) : w.Write(Convert.ToInt64(v, Inv))
                    Case "f"c : U8(8) : w.Write(Convert.ToDouble(v, Inv))
                    Case "d"c
                        Dim d = If(TypeOf v Is DateTime, CDate(v), DateTime.Parse(Convert.ToString(v, Inv), Inv))
                        Dim days = (d.Date - New DateTime(1900, 1, 1)).Days
                        Dim ticks = CInt(Math.Round(d.TimeOfDay.Ticks * 0.3 / 10000.0))
                        If ticks >= 25920000 Then days += 1 : ticks = 0
                        U8(8) : w.Write(days) : w.Write(ticks)
                    Case Else
                        Dim s = If(TypeOf v Is DateTime, CDate(v).ToString(DateFormat, Inv), Convert.ToString(v, Inv))
                        Dim b = Encoding.Unicode.GetBytes(s)
                        U16(b.Length) : w.Write(b)
                End Select
            Next
        Next
        Done(doneToken, more Or &H10, &HC1, rows.Count)
    End Sub

    ' i = int, l = bigint, f = float, d = datetime, s = nvarchar, " " = unknown.
    Shared Function KindOf(decl As String) As Char
        Dim d = decl.ToLowerInvariant()
        If d.Contains("bigint") Then Return "l"c
        If d.Contains("int") OrElse d.StartsWith("bit") Then Return "i"c
        If d.Contains("date") OrElse d.Contains("time") Then Return "d"c
        For Each n In {"float", "real", "doub", "dec", "num", "money"}
            If d.Contains(n) Then Return "f"c
        Next
        If d.Contains("char") OrElse d.Contains("text") OrElse d.Contains("clob") Then Return "s"c
        Return " "c
    End Function

    Shared Function KindOfValue(v As Object) As Char
        If TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Boolean Then Return "i"c
        If TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then Return "f"c
        If TypeOf v Is DateTime Then Return "d"c
        Return "s"c
    End Function
End Class
