' Stand-in for SQL Server: the TDS tokens it answers with (COLMETADATA, ROW, DONE, ERROR, ENVCHANGE).
Imports System.IO
Imports System.Text
Imports Microsoft.Data.Sqlite

Public Module TdsTokens
    Public Const DoneError As Integer = &H2
    Public Const DoneCount As Integer = &H10
    Public Const DoneAttention As Integer = &H20
    Private Const SelectCommand As Integer = &HC1
    ''' <summary>Latin1_General_CI_AS, sent with every NVARCHAR column.</summary>
    Public ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private Const MaxChars As Integer = 4000

    Private Enum ColumnKind
        Int32
        Int64
        Float
        Text
    End Enum

    Public Sub WriteUInt16(s As Stream, value As Integer)
        s.WriteByte(CByte(value And 255)) : s.WriteByte(CByte((value >> 8) And 255))
    End Sub

    Private Sub WriteBytes(s As Stream, b As Byte())
        s.Write(b, 0, b.Length)
    End Sub

    Public Function BVarChar(text As String) As Byte()
        Return New Byte() {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function

    Public Sub WriteEnvChange(s As Stream, type As Byte, newValue As Byte(), oldValue As Byte())
        s.WriteByte(&HE3)
        WriteUInt16(s, 1 + newValue.Length + oldValue.Length)
        s.WriteByte(type) : WriteBytes(s, newValue) : WriteBytes(s, oldValue)
    End Sub

    Public Sub WriteDone(s As Stream, status As Integer, command As Integer, rows As Long)
        s.WriteByte(&HFD)
        WriteUInt16(s, status) : WriteUInt16(s, command)
        WriteBytes(s, BitConverter.GetBytes(rows))
    End Sub

    Public Function Done(status As Integer, command As Integer, rows As Long) As Byte()
        Dim s As New MemoryStream
        WriteDone(s, status, command, rows)
        Return s.ToArray()
    End Function

    ''' <summary>An ERROR token (severity 16, so the client raises SqlException) and the closing DONE.</summary>
    Public Function ErrorAndDone(message As String) As Byte()
        Dim body As New MemoryStream
        WriteBytes(body, BitConverter.GetBytes(50000))
        body.WriteByte(1) : body.WriteByte(16)
        WriteUInt16(body, message.Length) : WriteBytes(body, Encoding.Unicode.GetBytes(message))
        WriteBytes(body, BVarChar("SqlServerStandIn")) : body.WriteByte(0)
        WriteBytes(body, BitConverter.GetBytes(1))
        Dim s As New MemoryStream
        s.WriteByte(&HAA)
        WriteUInt16(s, CInt(body.Length))
        body.WriteTo(s)
        WriteDone(s, DoneError, 0, 0)
        Return s.ToArray()
    End Function

    ''' <summary>
    ''' COLMETADATA, one ROW per record and DONE with the row count. Column types follow the values
    ''' SQLite returns: whole numbers as INT or BIGINT, reals as FLOAT, the rest as NVARCHAR(4000).
    ''' </summary>
    Public Sub WriteResultSet(s As Stream, reader As SqliteDataReader)
        Dim rows As New List(Of Object())
        Do While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        Loop
        Dim kinds(reader.FieldCount - 1) As ColumnKind
        s.WriteByte(&H81)
        WriteUInt16(s, reader.FieldCount)
        For c As Integer = 0 To reader.FieldCount - 1
            Dim col As Integer = c
            ' Types come from the values returned, not from declared column types as in SQL
            ' Server; a column with no non-null values is INT if its declared type contains INT,
            ' else NVARCHAR.
            kinds(c) = KindOf(rows.Select(Function(r) r(col)).Where(Function(v) Not TypeOf v Is DBNull).ToList(), reader.GetDataTypeName(c))
            WriteBytes(s, New Byte() {0, 0, 0, 0, 1, 0})
            Select Case kinds(c)
                Case ColumnKind.Int32 : WriteBytes(s, New Byte() {&H26, 4})
                Case ColumnKind.Int64 : WriteBytes(s, New Byte() {&H26, 8})
                Case ColumnKind.Float : WriteBytes(s, New Byte() {&H6D, 8})
                Case Else
                    s.WriteByte(&HE7) : WriteUInt16(s, MaxChars * 2) : WriteBytes(s, Collation)
            End Select
            WriteBytes(s, BVarChar(reader.GetName(c)))
        Next
        For Each row As Object() In rows
            s.WriteByte(&HD1)
            For c As Integer = 0 To row.Length - 1
                WriteValue(s, kinds(c), row(c))
            Next
        Next
        WriteDone(s, DoneCount Or 1, SelectCommand, rows.Count)
    End Sub

    Private Function KindOf(values As List(Of Object), declared As String) As ColumnKind
        If Not values.Any() Then Return If(declared.ToUpperInvariant().Contains("INT"), ColumnKind.Int32, ColumnKind.Text)
        If values.All(Function(v) TypeOf v Is Long) Then
            Return If(values.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), ColumnKind.Int32, ColumnKind.Int64)
        End If
        If values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then Return ColumnKind.Float
        Return ColumnKind.Text
    End Function

    Private Sub WriteValue(s As Stream, kind As ColumnKind, value As Object)
        If TypeOf value Is DBNull Then
            If kind = ColumnKind.Text Then WriteUInt16(s, &HFFFF) Else s.WriteByte(0)
            Return
        End If
        Select Case kind
            Case ColumnKind.Int32 : s.WriteByte(4) : WriteBytes(s, BitConverter.GetBytes(CInt(value)))
            Case ColumnKind.Int64 : s.WriteByte(8) : WriteBytes(s, BitConverter.GetBytes(CLng(value)))
            Case ColumnKind.Float : s.WriteByte(8) : WriteBytes(s, BitConverter.GetBytes(CDbl(value)))
            Case Else
                ' Blobs go out as hex text and any text is cut at 4000 characters, where SQL
                ' Server would send the column's own type and the whole value.
                Dim text As String = If(TypeOf value Is Byte(), Convert.ToHexString(CType(value, Byte())), Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                If text.Length > MaxChars Then text = text.Substring(0, MaxChars)
                WriteUInt16(s, text.Length * 2) : WriteBytes(s, Encoding.Unicode.GetBytes(text))
        End Select
    End Sub
End Module
