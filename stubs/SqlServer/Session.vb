' One client connection: PRELOGIN, LOGIN7, then SQL batches, RPCs (sp_executesql) and attentions.

Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Data.Sqlite

Class Session
    ReadOnly client As TcpClient
    ReadOnly spid As Integer
    Dim stream As Stream
    Dim packetSize As Integer = 4096
    Dim catalog As String
    Dim db As SqliteConnection
    ' Session options set by SET statements.
    Public FmtOnly, NoCount As Boolean

    Sub New(client As TcpClient, spid As Integer)
        Me.client = client : Me.spid = spid
    End Sub

    Sub Run()
        Try
            Using client
                client.NoDelay = True
                stream = client.GetStream()
                Dim type, status As Byte
                Do
                    Dim msg = ReadMessage(stream, type, status)
                    If msg Is Nothing Then Exit Do
                    Select Case type
                        Case &H12 : PreLogin()
                        Case &H10 : If Not Login(msg) Then Exit Do
                        Case 1, 3 : Request(type, msg, status)
                        Case 6 ' attention: everything was already answered, so just acknowledge it
                            Dim t As New Tokens()
                            t.Done(&HFD, &H20, 0, 0)
                            Reply(t)
                        Case Else
                            Dim t As New Tokens()
                            t.Message(40000, 1, 16, $"The SQL Server stand-in does not support TDS message type {type}.")
                            t.Done(&HFD, 2, 0, 0)
                            Reply(t)
                    End Select
                Loop
            End Using
        Catch ex As IOException
            ' the client went away
        Catch ex As Exception
            Log($"spid {spid}: {ex}")
        End Try
    End Sub

    Sub Reply(t As Tokens)
        SendMessage(stream, 4, t.ToArray(), packetSize, spid)
    End Sub

    ' Options: VERSION, ENCRYPTION (2 = ENCRYPT_NOT_SUP), INSTOPT, THREADID, MARS; then their data.
    Sub PreLogin()
        Dim options = {(0, 6), (1, 1), (2, 1), (3, 0), (4, 1)}
        Dim data As New List(Of Byte)
        Dim offset = options.Length * 5 + 1
        For Each o In options
            data.AddRange({CByte(o.Item1), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(o.Item2)})
            offset += o.Item2
        Next
        data.Add(&HFF)
        data.AddRange({15, 0, &H7, &HD0, 0, 0, 2, 0, 0})
        SendMessage(stream, 4, data.ToArray(), packetSize, spid)
    End Sub

    Function Login(msg As Byte()) As Boolean
        Dim field = Function(at As Integer) Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, at), 2 * BitConverter.ToUInt16(msg, at + 2))
        Dim user = field(40), database = field(68)
        ' The password is obfuscated: each byte had its nibbles swapped, then was XORed with A5.
        Dim pwd = msg.AsSpan(BitConverter.ToUInt16(msg, 44), 2 * BitConverter.ToUInt16(msg, 46)).ToArray()
        For i = 0 To pwd.Length - 1
            Dim b = pwd(i) Xor &HA5
            pwd(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        If database = "" Then database = "master"
        ' Integrated security (fIntSecurity, bit 7 of OptionFlags2): the SSPI token at ibSSPI/cbSSPI.
        Dim principal = If((msg(25) And &H80) = 0, Nothing, Integrated.Accept(msg.AsSpan(BitConverter.ToUInt16(msg, 78), BitConverter.ToUInt16(msg, 80)).ToArray()))
        If principal IsNot Nothing Then user = principal
        Dim t As New Tokens()
        ' Only the login sa with the password given by --password is accepted, unless a good
        ' integrated-security token came. SQL Server instead checks the login against its own
        ' logins.
        If principal Is Nothing AndAlso (Not user.Equals("sa", StringComparison.OrdinalIgnoreCase) OrElse Encoding.Unicode.GetString(pwd) <> Password) Then
            Log($"spid {spid}: login failed for '{user}'")
            t.Message(18456, 1, 14, $"Login failed for user '{user}'.")
        ElseIf Not Catalogs.TryGetValue(database, db) Then
            Log($"spid {spid}: unknown catalog '{database}'")
            t.Message(4060, 1, 11, $"Cannot open database ""{database}"" requested by the login. The login failed.")
            t.Message(18456, 1, 14, $"Login failed for user '{user}'.")
        End If
        If db Is Nothing Then
            t.Done(&HFD, 2, 0, 0)
            Reply(t)
            Return False
        End If
        catalog = Catalogs.Keys.First(Function(k) k.Equals(database, StringComparison.OrdinalIgnoreCase))
        Dim requested = BitConverter.ToInt32(msg, 8)
        Dim size = If(requested = 0, 4096, Math.Clamp(requested, 512, 32767))
        t.EnvChange(1, catalog, "master")
        t.Sized(&HE3, Sub(e)
                          e.Write(CByte(7)) : e.Write(CByte(5)) : e.Write(Collation) : e.Write(CByte(0))
                      End Sub)
        t.Sized(&HAD, Sub(e)
                          e.Write(CByte(1)) : e.Write(New Byte() {&H74, 0, 0, 4})
                          e.Str8("SqlServer stand-in (SQLite)") : e.Write(New Byte() {15, 0, &H7, &HD0})
                      End Sub)
        t.EnvChange(4, size.ToString(), packetSize.ToString())
        t.Done(&HFD, 0, 0, 0)
        Reply(t)
        packetSize = size
        Log($"spid {spid}: {user} logged in to {catalog}")
        Return True
    End Function

    ' A SQL batch (type 1) or an RPC (type 3); both start with ALL_HEADERS.
    Sub Request(type As Byte, msg As Byte(), status As Byte)
        Dim t As New Tokens()
        If (status And &H18) <> 0 Then ' RESETCONNECTION(SKIPTRAN): back to the login's state
            ' Only these two options are reset here. A SQL Server connection reset also clears
            ' other session state, such as temporary tables and other SET options.
            FmtOnly = False : NoCount = False
            t.Sized(&HE3, Sub(e) e.Write(New Byte() {18, 0, 0}))
        End If
        Dim r As New Reader(msg, BitConverter.ToInt32(msg, 0))
        If db Is Nothing Then
            t.Message(40000, 1, 16, "Not logged in.")
            t.Finish()
        ElseIf type = 1 Then
            Dim sql = r.Chars((msg.Length - r.Pos) \ 2)
            If Verbose Then Log($"spid {spid} batch: {sql}")
            SyncLock db
                SqlRunner.Execute(db, sql, Nothing, Me, t, False)
            End SyncLock
            t.Finish()
        Else
            Dim result = RunProc(r, t)
            t.Write(CByte(&H79)) : t.Write(result)
            t.Done(&HFE, If(result = 0, 0, 2), &HE0, 0)
        End If
        Reply(t)
    End Sub

    ' sp_executesql: statement, parameter definitions, then the parameter values by name.
    Function RunProc(r As Reader, t As Tokens) As Integer
        Dim params As New List(Of (Name As String, Value As Object))
        Dim proc As String
        Try
            Dim n = r.U16()
            proc = If(n = &HFFFF, If(r.U16() = 10, "sp_executesql", "?"), r.Chars(n))
            r.U16() ' option flags
            While r.Pos < r.Data.Length
                Dim name = r.Chars(r.U8())
                r.U8() ' status flags
                params.Add((name, ReadParameter(r)))
            End While
        Catch ex As Exception
            t.Message(8016, 1, 16, "The SQL Server stand-in could not read the RPC: " & ex.Message)
            Return 1
        End Try
        ' Only sp_executesql is run, under any name ending in it or procedure ID 10. Other
        ' procedures, which SQL Server would run, get error 2812 here.
        If Not proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse params.Count = 0 Then
            t.Message(2812, 62, 16, $"Could not find stored procedure '{proc}'.")
            Return 1
        End If
        Dim sql = CStr(params(0).Value)
        If Verbose Then Log($"spid {spid} rpc: {sql} | {String.Join(", ", params.Skip(2).Select(Function(p) $"{p.Name}={p.Value}"))}")
        SyncLock db
            Return If(SqlRunner.Execute(db, sql, params.Skip(2).ToList(), Me, t, True), 0, 1)
        End SyncLock
    End Function

    ' A parameter's TYPE_INFO and value, as a value for SQLite (DBNull for NULL).
    Shared Function ReadParameter(r As Reader) As Object
        Dim type = r.U8()
        Dim data As Byte()
        Select Case type
            Case &H26, &H24, &H68, &H6D, &H6F ' INTN GUID BITN FLTN DATETIMN
                r.U8()
                Dim n = r.U8()
                If n = 0 Then Return DBNull.Value
                data = r.Bytes(n)
            Case &H6A, &H6C ' DECIMALN NUMERICN
                r.U8() : r.U8()
                Dim scale = r.U8(), n = r.U8()
                If n = 0 Then Return DBNull.Value
                Dim b = r.Bytes(n), words(3) As Integer
                Buffer.BlockCopy(b, 1, words, 0, n - 1)
                ' A decimal wider than 96 bits is refused here, though SQL Server accepts decimals
                ' of up to 38 digits.
                If words(3) <> 0 Then Throw New OverflowException("decimal parameter out of range")
                Return New Decimal(words(0), words(1), words(2), b(0) = 0, CByte(scale))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR NCHAR VARCHAR CHAR VARBINARY BINARY
                Dim max = r.U16()
                If type <> &HA5 AndAlso type <> &HAD Then r.Bytes(5)
                If max = &HFFFF Then
                    data = r.Plp()
                Else
                    Dim n = r.U16()
                    data = If(n = &HFFFF, Nothing, r.Bytes(n))
                End If
            Case &H63, &H23, &H22 ' NTEXT TEXT IMAGE
                r.I32()
                If type <> &H22 Then r.Bytes(5)
                Dim n = r.I32()
                data = If(n = -1, Nothing, r.Bytes(n))
            Case Else
                ' Other parameter types, such as date, time, datetime2 or money, are refused here,
                ' though SQL Server accepts them.
                Throw New NotSupportedException($"parameter type 0x{type:X2} is not supported")
        End Select
        If data Is Nothing Then Return DBNull.Value
        Select Case type
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(data)
            Case &HA7, &HAF, &H23 : Return Encoding.Latin1.GetString(data)
            Case &HA5, &HAD, &H22 : Return data
            Case &H24 : Return New Guid(data).ToString()
            Case &H68 : Return data(0) <> 0
            Case &H6D : Return If(data.Length = 4, BitConverter.ToSingle(data), BitConverter.ToDouble(data))
            Case &H6F ' datetime: days since 1900-01-01, then 1/300 s since midnight
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(data)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) / 0.3))
            Case Else ' INTN
                Select Case data.Length
                    Case 1 : Return CLng(data(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(data))
                    Case 4 : Return CLng(BitConverter.ToInt32(data))
                    Case Else : Return BitConverter.ToInt64(data)
                End Select
        End Select
    End Function
End Class
