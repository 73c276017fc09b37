' TDS framing and the token stream, little-endian unless the protocol says otherwise (MS-TDS).

Imports System.IO
Imports System.Text

Module Tds
    ' SQL_Latin1_General_CP1_CI_AS, as sent in ENVCHANGE and with every nvarchar column.
    Public ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    ' Reads one message (all packets up to the one flagged end-of-message); Nothing at end of stream.
    Function ReadMessage(s As Stream, ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream(), header(7) As Byte, first = True
        Do
            If Not ReadFull(s, header) Then Return Nothing
            If first Then type = header(0) : status = header(1) : first = False
            Dim data((CInt(header(2)) << 8 Or header(3)) - 9) As Byte
            If Not ReadFull(s, data) Then Return Nothing
            body.Write(data, 0, data.Length)
        Loop Until (header(1) And 1) <> 0
        Return body.ToArray()
    End Function

    Private Function ReadFull(s As Stream, buffer As Byte()) As Boolean
        Dim done = 0
        While done < buffer.Length
            Dim n = s.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ' Sends a message as packets of at most packetSize bytes (header included).
    Sub SendMessage(s As Stream, type As Byte, data As Byte(), packetSize As Integer, spid As Integer)
        Dim offset = 0, id = 1
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - offset)
            Dim last = offset + n >= data.Length
            Dim packet(n + 7) As Byte
            packet(0) = type : packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((n + 8) >> 8) : packet(3) = CByte((n + 8) And &HFF)
            packet(4) = CByte(spid >> 8) : packet(5) = CByte(spid And &HFF)
            packet(6) = CByte(id And &HFF)
            Array.Copy(data, offset, packet, 8, n)
            s.Write(packet, 0, packet.Length)
            offset += n : id += 1
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub
End Module

' Builds a token stream (the body of a server response).
Class Tokens
    Inherits BinaryWriter

    Sub New()
        MyBase.New(New MemoryStream())
    End Sub

    Function ToArray() As Byte()
        Flush()
        Return CType(BaseStream, MemoryStream).ToArray()
    End Function

    ' B_VARCHAR and US_VARCHAR: a byte or ushort count of UTF-16 characters, then the characters.
    Sub Str8(s As String)
        Write(CByte(s.Length)) : Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub Str16(s As String)
        Write(CUShort(s.Length)) : Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ' A token whose body starts with its ushort length.
    Sub Sized(token As Byte, body As Action(Of Tokens))
        Using t As New Tokens()
            body(t)
            Dim bytes = t.ToArray()
            Write(token) : Write(CUShort(bytes.Length)) : Write(bytes)
        End Using
    End Sub

    Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        Sized(&HE3, Sub(t)
                        t.Write(type) : t.Str8(newValue) : t.Str8(oldValue)
                    End Sub)
    End Sub

    Sub Message(number As Integer, state As Byte, severity As Byte, text As String)
        Sized(If(severity > 10, CByte(&HAA), CByte(&HAB)),
              Sub(t)
                  t.Write(number) : t.Write(state) : t.Write(severity) : t.Str16(text)
                  t.Str8("SQLSTANDIN") : t.Str8("") : t.Write(1)
              End Sub)
    End Sub

    ' DONE (&HFD), DONEPROC (&HFE) or DONEINPROC (&HFF); the row count is a ULONGLONG.
    Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        Write(token)
        lastDone = BaseStream.Position
        Write(CUShort(status)) : Write(CUShort(curCmd)) : Write(count)
    End Sub

    Private lastDone As Long = -1

    ' Ends a batch's answer: the last DONE loses its DONE_MORE flag, or a final DONE is added.
    Sub Finish()
        If lastDone < 0 Then Done(&HFD, 0, 0, 0) : Return
        Flush()
        Dim buffer = CType(BaseStream, MemoryStream).GetBuffer()
        buffer(CInt(lastDone)) = buffer(CInt(lastDone)) And CByte(&HFE)
    End Sub

    ' PLP: total length, one chunk, terminator; Nothing is the PLP null.
    Sub Plp(data As Byte())
        If data Is Nothing Then Write(-1L) : Return
        Write(CLng(data.Length))
        If data.Length > 0 Then Write(data.Length) : Write(data)
        Write(0)
    End Sub
End Class

' Reads the fields of a client message.
Class Reader
    Public ReadOnly Data As Byte()
    Public Pos As Integer

    Sub New(data As Byte(), pos As Integer)
        Me.Data = data : Me.Pos = pos
    End Sub

    Function Bytes(n As Integer) As Byte()
        Dim b = Data.AsSpan(Pos, n).ToArray()
        Pos += n
        Return b
    End Function

    Function U8() As Integer
        Pos += 1
        Return Data(Pos - 1)
    End Function

    Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function

    Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function

    Function Chars(n As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(n * 2))
    End Function

    ' A PLP value: total length (all ones = null), then chunks up to a zero-length one.
    Function Plp() As Byte()
        Dim total = BitConverter.ToInt64(Bytes(8))
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(Bytes(n))
        Loop
    End Function
End Class
