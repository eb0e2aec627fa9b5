' Stand-in for SQL Server: TDS packet framing and the login exchange.
Imports System.IO
Imports System.Text

''' <summary>One client connection: reads whole TDS messages and sends answers split into packets.</summary>
Public Class TdsSession
    Public Const SqlBatch As Byte = 1
    Public Const Attention As Byte = 6
    Public Const Login7 As Byte = 16
    Public Const PreLogin As Byte = 18
    Private Const TabularResult As Byte = 4
    ''' <summary>Packet size announced at login; answers are split to fit it.</summary>
    Public Const PacketSize As Integer = 4096

    Private ReadOnly _stream As Stream

    Public Sub New(stream As Stream)
        _stream = stream
    End Sub

    ''' <summary>Reads packets until the end-of-message flag; False when the client has gone.</summary>
    Public Function ReadMessage(ByRef type As Byte, ByRef payload As Byte()) As Boolean
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExactly(header, 8) Then Return False
            type = header(0)
            Dim body(((CInt(header(2)) << 8) Or header(3)) - 9) As Byte
            If Not ReadExactly(body, body.Length) Then Return False
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        payload = message.ToArray()
        Return True
    End Function

    Private Function ReadExactly(buffer As Byte(), count As Integer) As Boolean
        Dim done As Integer = 0
        Do While done < count
            Dim n As Integer = _stream.Read(buffer, done, count - done)
            If n = 0 Then Return False
            done += n
        Loop
        Return True
    End Function

    ''' <summary>Sends a tabular result, split into packets of at most PacketSize bytes.</summary>
    Public Sub Send(data As Byte())
        Dim offset As Integer = 0, packetId As Byte = 1
        Do
            Dim chunk As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + chunk >= data.Length
            Dim packet(chunk + 7) As Byte
            packet(0) = TabularResult
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((chunk + 8) >> 8) : packet(3) = CByte((chunk + 8) And 255)
            packet(6) = packetId
            Array.Copy(data, offset, packet, 8, chunk)
            _stream.Write(packet, 0, packet.Length)
            offset += chunk : packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
        _stream.Flush()
    End Sub

    ''' <summary>PRELOGIN answer: version 11.0, encryption not supported, no instance error, no MARS.</summary>
    Public Shared Function PreLoginAnswer() As Byte()
        Dim options As Byte()() = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim data As New MemoryStream
        Dim offset As Integer = options.Length * 5 + 1
        For token As Integer = 0 To options.Length - 1
            data.WriteByte(CByte(token))
            data.WriteByte(CByte(offset >> 8)) : data.WriteByte(CByte(offset And 255))
            data.WriteByte(0) : data.WriteByte(CByte(options(token).Length))
            offset += options(token).Length
        Next
        data.WriteByte(255)
        For Each value As Byte() In options
            data.Write(value, 0, value.Length)
        Next
        Return data.ToArray()
    End Function

    ''' <summary>LOGIN7 answer: database, collation and packet size changes, LOGINACK for TDS 7.4, DONE.</summary>
    Public Shared Function LoginAnswer() As Byte()
        Dim data As New MemoryStream
        TdsTokens.WriteEnvChange(data, 1, TdsTokens.BVarChar("master"), TdsTokens.BVarChar("master"))
        TdsTokens.WriteEnvChange(data, 7, New Byte() {5}.Concat(TdsTokens.Collation).ToArray(), New Byte() {0})
        TdsTokens.WriteEnvChange(data, 4, TdsTokens.BVarChar(CStr(PacketSize)), TdsTokens.BVarChar(CStr(PacketSize)))
        Dim ack As New MemoryStream
        ack.WriteByte(1)
        ack.Write(New Byte() {&H74, 0, 0, 4}, 0, 4)
        Dim name As Byte() = TdsTokens.BVarChar("SqlServerStandIn")
        ack.Write(name, 0, name.Length)
        ack.Write(New Byte() {11, 0, 0, 0}, 0, 4)
        data.WriteByte(&HAD)
        TdsTokens.WriteUInt16(data, CInt(ack.Length))
        ack.WriteTo(data)
        TdsTokens.WriteDone(data, 0, 0, 0)
        Return data.ToArray()
    End Function

    ''' <summary>The UCS-2 text of a SQL batch, after its ALL_HEADERS block.</summary>
    Public Shared Function BatchText(payload As Byte()) As String
        Dim skip As Integer = 0
        If payload.Length >= 4 Then
            Dim total As Integer = BitConverter.ToInt32(payload, 0)
            If total >= 4 AndAlso total <= payload.Length Then skip = total
        End If
        Return Encoding.Unicode.GetString(payload, skip, payload.Length - skip)
    End Function
End Class
