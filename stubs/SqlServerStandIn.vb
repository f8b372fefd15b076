' STAND-IN, not the real server: a small Microsoft SQL Server replacement for running and testing
' AlneTor on machines that have no SQL Server. It listens on 127.0.0.1:1433, speaks the TDS protocol
' as Mono's System.Data.SqlClient uses it (pre-login without encryption, login, SQL batches and
' sp_executesql) and keeps its data in SQLite through Mono.Data.Sqlite. Only the T-SQL forms that
' AlneTor and its schema use are turned into SQLite's; every result is what SQLite computed.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.Data.Sqlite

Public Class SqlServerStandIn
    Private Shared db As SqliteConnection
    Private Shared ReadOnly dbLock As New Object
    Private Shared ReadOnly Trace As Boolean = Environment.GetEnvironmentVariable("STANDIN_TRACE") <> ""

    Public Shared Sub Start(dbPath As String, initScript As String, port As Integer)
        Dim isNew As Boolean = Not File.Exists(dbPath)
        db = New SqliteConnection("Data Source=" & dbPath & ";Version=3;")
        db.Open()
        If isNew AndAlso initScript <> "" Then
            For Each batch In Regex.Split(File.ReadAllText(initScript), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                Dim result As New TokenWriter(&H71)
                RunBatch(batch, result)
                If result.Failed Then Throw New InvalidDataException("Init script failed: " & result.LastError)
            Next
        End If
        Listen(port, AddressOf Serve)
    End Sub

    ' ---- TDS messages -------------------------------------------------------------------------

    Private Shared Function ReadMessage(s As Stream, ByRef msgType As Byte) As Byte()
        Dim payload As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExact(s, header, 8) Then Return Nothing
            msgType = header(0)
            Dim length As Integer = header(2) * 256 + header(3)
            Dim body(length - 9) As Byte
            If Not ReadExact(s, body, length - 8) Then Return Nothing
            payload.Write(body, 0, length - 8)
            If (header(1) And 1) = 1 Then Exit Do
        Loop
        Return payload.ToArray()
    End Function

    Private Shared Function ReadExact(s As Stream, buf As Byte(), count As Integer) As Boolean
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = s.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    Private Shared Sub SendMessage(s As Stream, payload As Byte(), packetSize As Integer)
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim chunk As Integer = Math.Min(packetSize - 8, payload.Length - offset)
            Dim last As Boolean = offset + chunk >= payload.Length
            Dim packet(chunk + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((chunk + 8) >> 8)
            packet(3) = CByte((chunk + 8) And &HFF)
            packet(6) = packetId
            Array.Copy(payload, offset, packet, 8, chunk)
            s.Write(packet, 0, packet.Length)
            offset += chunk
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub

    Private Shared Sub Serve(client As TcpClient)
        Dim version As Byte = &H71
        ' The packet size stays 4096 for the whole connection and no packet-size change is
        ' announced at login, whereas SQL Server replies with the packet size it agreed to.
        Dim packetSize As Integer = 4096
        Try
            Using client
                Dim s As NetworkStream = client.GetStream()
                Dim msgType As Byte
                Do
                    Dim payload As Byte() = ReadMessage(s, msgType)
                    If payload Is Nothing Then Exit Do
                    Dim w As New TokenWriter(version)
                    Select Case msgType
                        Case &H12 ' pre-login: version, encryption not supported, no instance, no MARS
                            SendMessage(s, New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                                                       10, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0}, packetSize)
                            Continue Do
                        Case &H10 ' login7
                            version = payload(7)
                            w = New TokenWriter(version)
                            ' Any user name and password are accepted here, whereas SQL Server
                            ' checks them and answers a failed login with error 18456; the reply
                            ' also echoes the client's own TDS version back.
                            w.LoginAck(ReadLoginString(payload, 68), New Byte() {payload(7), payload(6), payload(5), payload(4)})
                            w.Done(0, 0, False)
                        Case &H1 ' SQL batch
                            Dim text As String = Encoding.Unicode.GetString(payload, SkipHeaders(payload, version), payload.Length - SkipHeaders(payload, version))
                            RunBatch(text, w)
                        Case &H3 ' RPC
                            RunRpc(payload, SkipHeaders(payload, version), w)
                        Case Else
                            w.ErrorToken(50000, "Unsupported message type " & msgType)
                            w.Done(2, 0, False)
                    End Select
                    SendMessage(s, w.ToArray(), packetSize)
                Loop
            End Using
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Shared Function ReadLoginString(payload As Byte(), offsetField As Integer) As String
        Dim offset As Integer = BitConverter.ToUInt16(payload, offsetField)
        Dim length As Integer = BitConverter.ToUInt16(payload, offsetField + 2)
        Return Encoding.Unicode.GetString(payload, offset, length * 2)
    End Function

    Private Shared Function SkipHeaders(payload As Byte(), version As Byte) As Integer
        If version < &H72 OrElse payload.Length < 4 Then Return 0
        Return BitConverter.ToInt32(payload, 0)
    End Function

    ' ---- RPC: sp_executesql with typed parameters -----------------------------------------------

    Private Shared Sub RunRpc(p As Byte(), pos As Integer, w As TokenWriter)
        Dim procName As String
        Dim nameLen As Integer = BitConverter.ToUInt16(p, pos) : pos += 2
        If nameLen = &HFFFF Then
            procName = If(BitConverter.ToUInt16(p, pos) = 10, "sp_executesql", "proc" & BitConverter.ToUInt16(p, pos)) : pos += 2
        Else
            procName = Encoding.Unicode.GetString(p, pos, nameLen * 2) : pos += nameLen * 2
        End If
        pos += 2 ' option flags
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While pos < p.Length
            Dim nLen As Integer = p(pos) : pos += 1
            Dim name As String = Encoding.Unicode.GetString(p, pos, nLen * 2) : pos += nLen * 2
            pos += 1 ' status
            values.Add(New KeyValuePair(Of String, Object)(name, ReadTypedValue(p, pos, w.Version)))
        End While
        ' Only sp_executesql runs here, and any other procedure name gets error 2812, which SQL
        ' Server gives only for a procedure that does not exist.
        If procName.ToLower() <> "sp_executesql" Then
            w.ErrorToken(2812, "Could not find stored procedure '" & procName & "'.")
            w.Done(2, 0, False)
            Return
        End If
        Dim parms As New Dictionary(Of String, Object)
        ' Values from the third one on are taken as the statement's parameters and the declaration
        ' list is skipped, so values are not converted to their declared types as SQL Server
        ' converts them.
        For i As Integer = 2 To values.Count - 1
            parms(values(i).Key) = values(i).Value
        Next
        RunBatch(CStr(values(0).Value), w, parms)
    End Sub

    Private Shared Function ReadTypedValue(p As Byte(), ByRef pos As Integer, version As Byte) As Object
        Dim type As Byte = p(pos) : pos += 1
        Select Case type
            Case &HE7, &HA7 ' nvarchar, varchar
                pos += 2
                If version >= &H71 Then pos += 5
                Dim len As Integer = BitConverter.ToUInt16(p, pos) : pos += 2
                If len = &HFFFF Then Return DBNull.Value
                Dim s As String = If(type >= &HE7, Encoding.Unicode.GetString(p, pos, len), Encoding.Default.GetString(p, pos, len))
                pos += len
                Return s
            Case &H26, &H68 ' intn, bitn
                pos += 1
                Dim len As Integer = p(pos) : pos += 1
                Dim v As Object = DBNull.Value
                Select Case len
                    Case 1 : v = CLng(p(pos))
                    Case 2 : v = CLng(BitConverter.ToInt16(p, pos))
                    Case 4 : v = CLng(BitConverter.ToInt32(p, pos))
                    Case 8 : v = BitConverter.ToInt64(p, pos)
                End Select
                pos += len
                Return v
            Case &H6F ' datetimen: days since 1900-01-01, then 1/300 seconds; kept as the schema's text form
                pos += 1
                Dim len As Integer = p(pos) : pos += 1
                If len = 0 Then Return DBNull.Value
                Dim d As Date = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(p, pos)).AddMilliseconds(BitConverter.ToUInt32(p, pos + 4) * 10.0 / 3)
                pos += len
                Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Case Else
                ' Parameter types other than these three groups, which SQL Server accepts, throw
                ' here instead of being read.
                Throw New NotSupportedException("Unsupported parameter type 0x" & Hex(type))
        End Select
    End Function

    ' ---- Running T-SQL on SQLite ------------------------------------------------------------------

    Public Shared Sub RunBatch(batch As String, w As TokenWriter, Optional parms As Dictionary(Of String, Object) = Nothing)
        If Trace Then Console.Error.WriteLine("SQL> " & batch)
        Dim statements As List(Of String) = SplitStatements(batch)
        ' One lock over the single shared connection makes batches from every client connection
        ' run one at a time, whereas SQL Server runs them side by side.
        SyncLock dbLock
            For i As Integer = 0 To statements.Count - 1
                Dim more As Boolean = i < statements.Count - 1
                Dim sql As String = Translate(statements(i))
                Try
                    Using cmd As New SqliteCommand(sql, db)
                        If parms IsNot Nothing Then
                            For Each kv In parms
                                If Regex.IsMatch(sql, kv.Key & "\b") Then cmd.Parameters.Add(New SqliteParameter(kv.Key, kv.Value))
                            Next
                        End If
                        If Regex.IsMatch(sql, "^\s*SELECT\b", RegexOptions.IgnoreCase) Then
                            Using rdr = cmd.ExecuteReader()
                                w.ResultSet(rdr)
                            End Using
                            w.Done(&H10, w.LastRowCount, more)
                        Else
                            Dim n As Integer = cmd.ExecuteNonQuery()
                            w.Done(&H10, Math.Max(n, 0), more)
                        End If
                    End Using
                Catch ex As Exception
                    If Trace Then Console.Error.WriteLine("ERR> " & ex.Message & " :: " & sql)
                    ' Every failure goes out as error 50000, severity 16, with SQLite's message,
                    ' where SQL Server reports its own error numbers and text. The statements
                    ' after the failing one are not run.
                    w.ErrorToken(50000, ex.Message.Replace(vbCrLf, " ").Replace(vbLf, " "))
                    w.Done(2, 0, False)
                    Exit For
                End Try
            Next
            If statements.Count = 0 Then w.Done(0, 0, False)
        End SyncLock
    End Sub

    Private Shared Function SplitStatements(batch As String) As List(Of String)
        Dim result As New List(Of String)
        Dim sb As New StringBuilder
        Dim inQuote As Boolean = False
        For Each c As Char In batch
            If c = "'"c Then inQuote = Not inQuote
            If c = ";"c AndAlso Not inQuote Then
                If sb.ToString().Trim() <> "" Then result.Add(sb.ToString())
                sb.Clear()
            Else
                sb.Append(c)
            End If
        Next
        If sb.ToString().Trim() <> "" Then result.Add(sb.ToString())
        Return result
    End Function

    ''' <summary>Turns the T-SQL forms that AlneTor uses into SQLite's; string literals are left as they are,
    ''' but for a month/day/year date, which SQL Server would convert when comparing it with a date.</summary>
    Public Shared Function Translate(statement As String) As String
        Dim literals As New List(Of String)
        Dim code As String = Regex.Replace(statement, "N?'(?:[^']|'')*'", Function(lm As Match)
                                                                               literals.Add(DateLiteral(lm.Value.TrimStart("N"c)))
                                                                               Return ChrW(1) & (literals.Count - 1) & ChrW(1)
                                                                           End Function)
        code = code.Trim()
        Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        code = Regex.Replace(code, "^TRUNCATE\s+TABLE\s+", "DELETE FROM ", Opts)
        code = Regex.Replace(code, "^SELECT\s+(.*?)\s+INTO\s+(\w+)\s+FROM\s", "CREATE TABLE $2 AS SELECT $1 FROM ", Opts)
        Dim top As Match = Regex.Match(code, "^SELECT\s+TOP\s+(\d+)\s+", Opts)
        If top.Success Then code = "SELECT " & code.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
        code = Regex.Replace(code, "\bint\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)", "INTEGER", Opts)
        code = Regex.Replace(code, "\((max)\)", "", Opts)
        code = Regex.Replace(code, "\bISNULL\s*\(", "IFNULL(", Opts)
        code = Regex.Replace(code, "\bCONVERT\s*\(\s*n?varchar\s*\(\s*\d+\s*\)\s*,\s*([^,()]+)\s*,\s*120\s*\)", "strftime('%Y-%m-%d %H:%M:%S', $1)", Opts)
        Dim lm2 As Match = Regex.Match(code, "\bLEFT\s*\(", Opts)
        While lm2.Success
            ' LEFT(x, n) becomes substr(x, 1, n): find the comma that separates the two arguments
            Dim depth As Integer = 0
            Dim lastComma As Integer = -1
            Dim j As Integer = lm2.Index + lm2.Length
            While j < code.Length
                If code(j) = "("c Then depth += 1
                If code(j) = ")"c Then
                    If depth = 0 Then Exit While
                    depth -= 1
                End If
                If code(j) = ","c AndAlso depth = 0 Then lastComma = j
                j += 1
            End While
            If lastComma < 0 Then Exit While
            code = code.Substring(0, lm2.Index) & "substr(" & code.Substring(lm2.Index + lm2.Length, lastComma - lm2.Index - lm2.Length) & ", 1" & code.Substring(lastComma)
            lm2 = Regex.Match(code, "\bLEFT\s*\(", Opts)
        End While
        Return Regex.Replace(code, ChrW(1) & "(\d+)" & ChrW(1), Function(m As Match) literals(CInt(m.Groups(1).Value)))
    End Function

    Private Shared Function DateLiteral(literal As String) As String
        Dim m As Match = Regex.Match(literal, "^'(\d{1,2})/(\d{1,2})/(\d{4})(?: (\d{1,2}):(\d{2}):(\d{2})(?: ?([AP]M))?)?'$", RegexOptions.IgnoreCase)
        If Not m.Success Then Return literal
        Dim hour As Integer = If(m.Groups(4).Success, CInt(m.Groups(4).Value), 0)
        If m.Groups(7).Success Then hour = (hour Mod 12) + If(m.Groups(7).Value.ToUpper() = "PM", 12, 0)
        Dim d As New DateTime(CInt(m.Groups(3).Value), CInt(m.Groups(1).Value), CInt(m.Groups(2).Value), hour,
                              If(m.Groups(5).Success, CInt(m.Groups(5).Value), 0), If(m.Groups(6).Success, CInt(m.Groups(6).Value), 0))
        Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss") & "'"
    End Function
End Class

''' <summary>Builds the tokens of one TDS reply.</summary>
Public Class TokenWriter
    Public ReadOnly Version As Byte
    Public Failed As Boolean
    Public LastError As String
    Public LastRowCount As Long
    Private ReadOnly ms As New MemoryStream
    Private ReadOnly bw As BinaryWriter

    Public Sub New(version As Byte)
        Me.Version = version
        bw = New BinaryWriter(ms)
    End Sub

    Public Function ToArray() As Byte()
        bw.Flush()
        Return ms.ToArray()
    End Function

    Private Sub BVarchar(s As String)
        bw.Write(CByte(s.Length))
        bw.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub LoginAck(database As String, tdsVersion As Byte())
        Dim env As Byte() = Encoding.Unicode.GetBytes(database)
        bw.Write(CByte(&HE3))
        bw.Write(CUShort(3 + env.Length))
        bw.Write(CByte(1))
        BVarchar(database)
        bw.Write(CByte(0))
        bw.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0}) ' default collation: Latin1_General_CI_AS
        Const ProgName As String = "Stand-in"
        bw.Write(CByte(&HAD))
        bw.Write(CUShort(1 + 4 + 1 + ProgName.Length * 2 + 4))
        bw.Write(CByte(1))
        bw.Write(tdsVersion)
        BVarchar(ProgName)
        bw.Write(New Byte() {10, 0, 0, 0})
    End Sub

    Public Sub Done(status As Integer, rowCount As Long, more As Boolean)
        bw.Write(CByte(&HFD))
        bw.Write(CUShort(status Or If(more, 1, 0)))
        bw.Write(CUShort(0))
        If Version >= &H72 Then bw.Write(rowCount) Else bw.Write(CInt(rowCount))
    End Sub

    Public Sub ErrorToken(number As Integer, message As String)
        Failed = True
        LastError = message
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Dim body As New MemoryStream
        Dim b As New BinaryWriter(body)
        b.Write(number)
        b.Write(CByte(1))
        b.Write(CByte(16))
        b.Write(CUShort(message.Length))
        b.Write(Encoding.Unicode.GetBytes(message))
        b.Write(CByte(0))
        b.Write(CByte(0))
        If Version >= &H72 Then b.Write(1) Else b.Write(CUShort(1))
        b.Flush()
        bw.Write(CByte(&HAA))
        bw.Write(CUShort(body.Length))
        bw.Write(body.ToArray())
    End Sub

    ''' <summary>Column metadata and rows; each column is typed from its values: whole numbers as bigint,
    ''' other numbers as float, the rest as nvarchar.</summary>
    Public Sub ResultSet(rdr As SqliteDataReader)
        Dim n As Integer = rdr.FieldCount
        Dim rows As New List(Of Object())
        While rdr.Read()
            Dim values(n - 1) As Object
            For i As Integer = 0 To n - 1
                values(i) = rdr.GetValue(i)
            Next
            rows.Add(values)
        End While
        Dim kinds(n - 1) As Integer ' 0 unknown, 1 integer, 2 float, 3 text
        For i As Integer = 0 To n - 1
            For Each r In rows
                kinds(i) = Math.Max(kinds(i), KindOf(r(i)))
            Next
            If kinds(i) = 0 Then
                Try
                    Dim t As Type = rdr.GetFieldType(i)
                    kinds(i) = If(t.IsPrimitive OrElse t Is GetType(Decimal), KindOf(Activator.CreateInstance(t)), 3)
                Catch
                    kinds(i) = 3
                End Try
            End If
        Next
        bw.Write(CByte(&H81))
        bw.Write(CUShort(n))
        For i As Integer = 0 To n - 1
            If Version >= &H72 Then bw.Write(0) Else bw.Write(CUShort(0))
            bw.Write(CUShort(1))
            Select Case kinds(i)
                ' Whole-number columns are sent as 8-byte intn, so a column that SQL Server would
                ' send as int reaches the client as a 64-bit value.
                Case 1 : bw.Write(New Byte() {&H26, 8})
                Case 2 : bw.Write(New Byte() {&H6D, 8})
                Case Else
                    bw.Write(CByte(&HE7))
                    bw.Write(CUShort(8000))
                    If Version >= &H71 Then bw.Write(New Byte() {9, 4, &HD0, 0, &H34})
            End Select
            BVarchar(rdr.GetName(i))
        Next
        For Each r In rows
            bw.Write(CByte(&HD1))
            For i As Integer = 0 To n - 1
                Dim v As Object = r(i)
                Dim isNull As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
                Select Case kinds(i)
                    Case 1
                        If isNull Then bw.Write(CByte(0)) Else bw.Write(CByte(8)) : bw.Write(Convert.ToInt64(v))
                    Case 2
                        If isNull Then bw.Write(CByte(0)) Else bw.Write(CByte(8)) : bw.Write(Convert.ToDouble(v))
                    Case Else
                        If isNull Then
                            bw.Write(CUShort(&HFFFF))
                        Else
                            Dim s As String = TextOf(v)
                            ' Text longer than 32000 characters is cut here, whereas SQL Server
                            ' sends the value whole.
                            If s.Length > 32000 Then s = s.Substring(0, 32000)
                            bw.Write(CUShort(s.Length * 2))
                            bw.Write(Encoding.Unicode.GetBytes(s))
                        End If
                End Select
            Next
        Next
        LastRowCount = rows.Count
    End Sub

    Private Shared Function KindOf(v As Object) As Integer
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return 0
        If TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Boolean Then Return 1
        If TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then Return 2
        Return 3
    End Function

    Private Shared Function TextOf(v As Object) As String
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss")
        If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
