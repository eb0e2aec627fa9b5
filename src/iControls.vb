Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Configuration
Imports System.IO

Module iControls

    Friend LogDir As String = System.Configuration.ConfigurationManager.AppSettings("LogPath")

    'Page SQL Shortcut functions
    Friend Sub AddUpdField(ByRef PartSQL As String, FieldData As Object, FieldName As String, Optional DataType As DBType = DBType.DBStringN, Optional SaveNULL As Boolean = False)
        FieldName = SanitizeField(FieldName)
        If Not CheckNothing(FieldData, DataType) Then
            PartSQL = IIf(Len(PartSQL) > 0, PartSQL & ", ", "") & FieldName & "=" & SQLQuotes(FieldData, DataType)
        Else
            If SaveNULL Then PartSQL = IIf(Len(PartSQL) > 0, PartSQL & ", ", "") & FieldName & "=NULL"
        End If
    End Sub

    Friend Sub AddInsertField(ByRef FieldSQL As String, ByRef ValueSQL As String, FieldData As Object, FieldName As String, Optional DataType As DBType = DBType.DBStringN)
        If Not CheckNothing(FieldData, DataType) Then
            FieldName = SanitizeField(FieldName)
            FieldSQL = IIf(Len(FieldSQL) > 0, FieldSQL & ", ", "") & FieldName
            ValueSQL = IIf(Len(ValueSQL) > 0, ValueSQL & ", ", "") & SQLQuotes(FieldData, DataType)
        End If
    End Sub

    Friend Sub AddSelField(ByRef FieldSQL As String, FieldData As Object, FieldName As String)
        If FieldData IsNot Nothing Then
            FieldName = SanitizeField(FieldName)
            FieldSQL = IIf(Len(FieldSQL) > 0, FieldSQL & ", ", "") & FieldName
        End If
    End Sub

    Friend Enum DBType
        DBString = 1
        DBStringN = 2
        DBDate = 3
        DBDateTime = 4
        DBShortDateTime = 5
        DBNumeric = 6
        DBFunction = 7
    End Enum

    Friend Function CheckNothing(ByRef Data As Object, DataType As DBType) As Boolean
        'Checks a data variable to see if it is empty or NULL based on it's vartype
        On Error Resume Next
        Select Case DataType
            Case DBType.DBDate, DBType.DBDateTime, DBType.DBShortDateTime
                If Data = Nothing Then CheckNothing = True
            Case Else
                If Data Is Nothing Then CheckNothing = True
        End Select
    End Function

    Friend Function SQLQuotes(Data As Object, Optional DataType As DBType = DBType.DBStringN) As String
        Select Case DataType
            Case DBType.DBString
                Data = Replace(Data, Chr(146), "'")
                Return "'" & Replace(Data, "'", "''") & "'"
            Case DBType.DBStringN
                Data = Replace(Data, Chr(146), "'")
                Return "N'" & Replace(Data, "'", "''") & "'"
            Case DBType.DBDate
                If IsDate(Data) Then Return "'" & Format(CDate(Data), "d MMM yyyy") & "'" Else Return "NULL"
            Case DBType.DBDateTime
                If IsDate(Data) Then Return "'" & Format(CDate(Data), "d MMM yyyy hh:mm:ss tt") & "'" Else Return "NULL"
            Case DBType.DBShortDateTime
                If IsDate(Data) Then Return "'" & Format(CDate(Data), "d MMM yyyy hh:mm tt") & "'" Else Return "NULL"
            Case DBType.DBNumeric
                If IsNumeric(Data) Then Return Replace(Data, "'", "") Else Return "NULL"
            Case DBType.DBFunction
                Return NZStr(Data)
            Case Else
                Return ""
        End Select
    End Function

    'Stored procedure SQL shortcut functions
    Friend Function SPI(Name As String, Value As Object) As SqlParameter
        'SQL Stored procedure input parameters shortcut function
        Dim SQLPrm As New SqlParameter(Name, Value)
        SQLPrm.Value = Value
        SQLPrm.Direction = ParameterDirection.Input
        Return SQLPrm
    End Function

    Friend Function SPO(Name As String, Value As Object) As SqlParameter
        'SQL Stored procedure output parameters shortcut function (with default return value)
        Dim SQLPrm As New SqlParameter(Name, Value)
        SQLPrm.Value = Value
        SQLPrm.Direction = ParameterDirection.Output
        Return SQLPrm
    End Function

    Friend Function SPO(Name As String, DBT As SqlDbType) As SqlParameter
        'SQL Stored procedure output parameters shortcut function (without default return value)
        Dim SQLPrm As New SqlParameter(Name, DBT)
        If SQLPrm.SqlDbType = SqlDbType.NVarChar Then SQLPrm.Size = -1
        SQLPrm.Direction = ParameterDirection.Output
        Return SQLPrm
    End Function

    Friend Function SPIO(Name As String, Value As Object) As SqlParameter
        'SQL Stored procedure input output parameters shortcut function
        Dim SQLPrm As New SqlParameter(Name, Value)
        SQLPrm.Value = Value
        SQLPrm.Direction = ParameterDirection.InputOutput
        Return SQLPrm
    End Function

    'NextNoCustom SQL function
    Friend Function GetNextNoCustom(Key As String, Tbl As String, Cond As String, DataConnStr As String, Optional TimeoutSecs As Integer = 240) As Integer
        Dim strSQL As String = "SELECT TOP 1 " & Key & " FROM " & Tbl & " " & Cond & " ORDER BY " & Key & " DESC"
        Dim intNext As Integer = 1, DT As DataTable = Nothing

        On Error Resume Next
        If ExecSQLDRCustom(strSQL, DT, DataConnStr, TimeoutSecs) < 0 Then Return -1 'Return -1 on error
        If DT.Rows.Count > 0 Then intNext = NZInt(DT.Rows(0).Item(0), 0) + 1
        Return intNext

    End Function

    'Custom Data Connection SQL functions
    Friend Function ExecSQLNonQueryCustom(strSQL As String, DataConnStr As String, Optional TimeoutSecs As Integer = 240) As Integer
        'Executes non query SQL (Update/Insert/Delete etc...) possibly against a custom data connection string
        Dim sqlCmd As SqlCommand, cn As SqlConnection = Nothing
        Try
            cn = New SqlConnection(DataConnStr)
            sqlCmd = New SqlCommand(strSQL, cn)
            sqlCmd.CommandTimeout = TimeoutSecs
            cn.Open()
            Return sqlCmd.ExecuteNonQuery()
        Catch sqlex As SqlClient.SqlException
            ExecSQLNonQueryCustom = -1 'Return -1 on error
            Log("ExecSQLNonQueryCustom Err LineNo: & " & sqlex.LineNumber & " ErrNo/Msg: " & sqlex.Number & " / " & sqlex.Message & vbCrLf & "   SQL: " & strSQL)
        Catch ex As Exception
            ExecSQLNonQueryCustom = -1 'Return -1 on error
            Log("ExecSQLNonQueryCustom Err ErrMsg: " & ex.Message & vbCrLf & "   SQL: " & strSQL)
        Finally
            If cn IsNot Nothing Then cn.Close()
            sqlCmd = Nothing
            cn = Nothing
        End Try
    End Function

    Friend Function ExecSQLScalarCustom(strSQL As String, ConnStr As String, Optional TimeoutSecs As Integer = 240) As Object
        'Executes scalar SQL possibly against a custom data connection string
        Dim sqlCmd As SqlCommand, cn As SqlConnection = Nothing
        Try
            cn = New SqlConnection(ConnStr)
            sqlCmd = New SqlCommand(strSQL, cn)
            sqlCmd.CommandTimeout = TimeoutSecs
            cn.Open()
            Return sqlCmd.ExecuteScalar()
        Catch sqlex As SqlClient.SqlException
            ExecSQLScalarCustom = Nothing 'Return Nothing on error
            Log("ExecSQLScalarCustom Err LineNo: & " & sqlex.LineNumber & " ErrNo/Msg: " & sqlex.Number & " / " & sqlex.Message & vbCrLf & "   SQL: " & strSQL)
        Catch ex As Exception
            ExecSQLScalarCustom = Nothing 'Return Nothing on error
            Log("ExecSQLScalarCustom Err ErrMsg: " & ex.Message & vbCrLf & "   SQL: " & strSQL)
        Finally
            If cn IsNot Nothing Then cn.Close()
            sqlCmd = Nothing
            cn = Nothing
        End Try
    End Function

    'Custom DataTable/DataSet Data Connection SQL functions
    Friend Function ExecSQLDRCustom(strSQL As String, ByRef DT As DataTable, DataConnStr As String, Optional TimeoutSecs As Integer = 240) As Integer
        'We no longer use datareaders - they are very taxing on the connection and don't timeout when the http session or asp.net page dies
        On Error GoTo Error_Handler
        'Executes the SQL and returns the results in a DataTable possibly against a custom data connection string
        Dim Rec As Integer 'intialise Record return into function var 
        Dim SQLDA As SqlDataAdapter = New SqlDataAdapter(strSQL, DataConnStr) 'Create SQL data adapter manually to reduce overhead (no designer)
        SQLDA.SelectCommand.CommandTimeout = TimeoutSecs
        If DT Is Nothing Then DT = New DataTable
        Rec = SQLDA.Fill(DT)
Error_Release:
        SQLDA = Nothing
        Return Rec
Error_Handler:
        Rec = -1 'Return rec = -1 on error
        Log("ExecSQLDRCustom (DataTable) Err ErrNo/Msg: " & Err.Number & " / " & Err.Description & vbCrLf & "   SQL: " & strSQL)
        GoTo Error_Release
    End Function

    Friend Function ExecSQLDRCustom(strSQL As String, ByRef DS As DataSet, DataConnStr As String, Optional TimeoutSecs As Integer = 240) As Integer
        'We no longer use datareaders - they are very taxing on the connection and don't timeout when the http session or asp.net page dies
        On Error GoTo Error_Handler
        'Executes the SQL and returns the results in a DataSet possibly against a custom data connection string
        Dim Rec As Integer 'intialise Record return into function var 
        Dim SQLDA As SqlDataAdapter = New SqlDataAdapter(strSQL, DataConnStr) 'Create SQL data adapter manually to reduce overhead (no designer)
        SQLDA.SelectCommand.CommandTimeout = TimeoutSecs
        If DS Is Nothing Then DS = New DataSet
        Rec = SQLDA.Fill(DS)
Error_Release:
        SQLDA = Nothing
        Return Rec
Error_Handler:
        Rec = -1 'Return rec = -1 on error
        Log("ExecSQLDRCustom (DataSet) Err ErrNo/Msg: " & Err.Number & " / " & Err.Description & vbCrLf & "   SQL: " & strSQL)
        GoTo Error_Release
    End Function

    'Custom Stored Procedures SQL functions
    Friend Function ExecSQLSPNonQueryCustom(SPName As String, ByRef SQLParams() As SqlParameter, DataConnStr As String, Optional TimeoutSecs As Integer = 240) As Integer
        'Executes a non query stored procedure possibly against a custom data connection string
        Dim sqlCmd As SqlCommand, cn As SqlConnection = Nothing
        Try
            cn = New SqlConnection(DataConnStr)
            sqlCmd = New SqlCommand(SPName, cn)
            sqlCmd.CommandTimeout = TimeoutSecs
            sqlCmd.CommandType = CommandType.StoredProcedure
            sqlCmd.Parameters.AddRange(SQLParams)
            cn.Open()
            Return sqlCmd.ExecuteNonQuery()
        Catch sqlex As SqlClient.SqlException
            ExecSQLSPNonQueryCustom = -1 'Return -1 on error
            Log("ExecSQLSPNonQueryCustom Err LineNo: & " & sqlex.LineNumber & " ErrNo/Msg: " & sqlex.Number & " / " & sqlex.Message & vbCrLf & "   SPName: " & SPName)
        Catch ex As Exception
            ExecSQLSPNonQueryCustom = -1 'Return -1 on error
            Log("ExecSQLSPNonQueryCustom Err ErrMsg: " & ex.Message & vbCrLf & "   SPName: " & SPName)
        Finally
            If cn IsNot Nothing Then cn.Close()
            sqlCmd = Nothing
            cn = Nothing
        End Try
    End Function

    Friend Function ExecSQLSPDRCustom(SPName As String, ByRef SQLParams() As SqlParameter, ByRef DT As DataTable, DataConnStr As String, Optional TimeoutSecs As Integer = 240) As Integer
        'Executes the stored procedure and returns the results in a DataTable possibly against a custom data connection string
        Dim sqlCmd As SqlCommand, cn As SqlConnection = Nothing, SQLDA As SqlDataAdapter
        Try
            cn = New SqlConnection(DataConnStr)
            sqlCmd = New SqlCommand(SPName, cn)
            sqlCmd.CommandTimeout = TimeoutSecs
            sqlCmd.CommandType = CommandType.StoredProcedure
            sqlCmd.Parameters.AddRange(SQLParams)
            SQLDA = New SqlDataAdapter
            SQLDA.SelectCommand = sqlCmd

            If DT Is Nothing Then DT = New DataTable
            cn.Open()
            Return SQLDA.Fill(DT)

        Catch sqlex As SqlClient.SqlException
            ExecSQLSPDRCustom = -1 'Return -1 on error
            Log("ExecSQLSPDRCustom Err LineNo: & " & sqlex.LineNumber & " ErrNo/Msg: " & sqlex.Number & " / " & sqlex.Message & vbCrLf & "   SPName: " & SPName)
        Catch ex As Exception
            ExecSQLSPDRCustom = -1 'Return -1 on error
            Log("ExecSQLSPDRCustom Err ErrMsg: " & ex.Message & vbCrLf & "   SPName: " & SPName)
        Finally
            If cn IsNot Nothing Then cn.Close()
            sqlCmd = Nothing
            cn = Nothing
            SQLDA = Nothing
        End Try
    End Function

    'Generic SQL sanitization and security functions
    Friend Function CheckSanitizeSelectSQL(SelectSQL As String) As String
        'Rejects the query (returns "") if any commenting is found in it
        If SelectSQL Is Nothing = True Then Return ""
        If InStr(SelectSQL, "--") > 0 Then Return ""
        If InStr(SelectSQL, "/*") > 0 Then Return ""
        If InStr(SelectSQL, "*/") > 0 Then Return ""
        Return SelectSQL
    End Function

    'Field sanitization and security functions
    Friend Function CheckSanitizeField(Fieldname As String, Optional AllowFieldPrefix As Boolean = False) As String
        'Splits the incoming SELECT columnname (tablename|alias.fieldname) string into it's parts 
        'and cleans each part up sending back a clean Select string - raises 10001 if dodgy characters found
        If Fieldname Is Nothing = True Then Return ""
        If InStr(Fieldname, "--") > 0 Then Err.Raise(10001, , "Illegal character in Fieldname")
        If InStr(Fieldname, ";") > 0 Then Err.Raise(10001, , "Illegal character in Fieldname")
        If InStr(Fieldname, "/") > 0 Then Err.Raise(10001, , "Illegal character in Fieldname")
        If InStr(Fieldname, "\") > 0 Then Err.Raise(10001, , "Illegal character in Fieldname")
        If InStr(Fieldname, "|") > 0 Then Err.Raise(10001, , "Illegal character in Fieldname")
        Dim FieldSplit As String()
        'Separate the parts of the field name into alias/fieldname
        If InStr(Fieldname, "].[") > 0 Then
            'Field/table aliases specified between square brackets
            Fieldname = Replace(Fieldname, "].[", "|")
            Fieldname = Replace(Fieldname, "[", "")
            Fieldname = Replace(Fieldname, "]", "")
            FieldSplit = Split(Fieldname, "|")
        Else
            'Field/table aliases are not specified between square brackets
            Fieldname = Replace(Fieldname, "[", "")
            Fieldname = Replace(Fieldname, "]", "")
            FieldSplit = Split(Fieldname, ".")
        End If
        'Check how many parts of the fieldname are present and re-assemble it how we like it
        If UBound(FieldSplit) = 0 Or AllowFieldPrefix = False Then
            Return "[" & FieldSplit(UBound(FieldSplit)) & "]"
        Else
            Return "[" & FieldSplit(0) & "].[" & FieldSplit(1) & "]"
        End If
    End Function

    Friend Function SanitizeField(Fieldname As String, Optional MaxLength As Integer = 30, Optional AddFieldBracketing As Boolean = True) As String
        'Sanitizes a SELECT columnname (NOT Table.Field) and adds [ ] to it
        On Error Resume Next
        'Remove SQL dodginess ( ' ; / \ | -- ) except the field bracket
        Fieldname = Replace(Fieldname, "'", "")
        Fieldname = Replace(Fieldname, ";", "")
        Fieldname = Replace(Fieldname, "/", "")
        Fieldname = Replace(Fieldname, "\", "")
        Fieldname = Replace(Fieldname, "|", "")
        Fieldname = Replace(Fieldname, "--", "")
        If AddFieldBracketing = True Then
            Fieldname = Replace(Fieldname, "[", "")
            Fieldname = Replace(Fieldname, "]", "")
            If MaxLength > 0 Then Fieldname = Left(Fieldname, MaxLength)
            Return "[" & Fieldname & "]"
        Else
            If MaxLength > 0 Then Fieldname = Left(Fieldname, MaxLength)
            Return Fieldname
        End If
    End Function

    Friend Function OnlyAlphaNum(InputStr As String) As String
        Return Regex.Replace(InputStr, "[^a-zA-Z0-9_\-]", "")
    End Function

    'Handy DB nulls array/variable test functions
    Friend Function StrNZ(Value As String) As Object
        'Returns NULL (DBNull) if the string is empty, otherwise the string itself
        On Error Resume Next
        If Len(Value) = 0 Then
            Return DBNull.Value
        End If
        Return Value
    End Function

    Friend Function NZStr(Value As Object, Optional DefaultStr As String = "") As String
        'Returns a String of characters from Value. If Value is DBNull, returns DefaultString (or "" if not supplied)
        On Error Resume Next
        NZStr = DefaultStr
        If IsDBNull(Value) = False Then If Value IsNot Nothing Then Return CStr(Value)
    End Function

    Friend Function NZInt(Value As Object, Optional DefaultInt As Integer = 0) As Integer
        'Returns an Integer of characters from Value. If Value is DBNull, returns DefaultInt (or 0 if not supplied)
        On Error Resume Next
        NZInt = DefaultInt
        If IsDBNull(Value) = False Then NZInt = CInt(Value)
    End Function

    Friend Function NZByte(Value As Object, Optional DefaultByte As Byte = 0) As Byte
        'Returns a Byte of characters from Value. If Value is DBNull, returns DefaultByte (or 0 if not supplied)
        On Error Resume Next
        NZByte = DefaultByte
        If IsDBNull(Value) = False Then NZByte = CByte(Value)
    End Function

    Friend Function NZSng(Value As Object, Optional DefaultSng As Single = 0) As Single
        'Returns a Single of characters from Value. If Value is DBNull, returns DefaultSng (or 0 if not supplied)
        On Error Resume Next
        NZSng = DefaultSng
        If IsDBNull(Value) = False Then NZSng = CSng(Value)
    End Function

    Friend Function NZDbl(Value As Object, Optional DefaultDbl As Double = 0) As Double
        'Returns a Double of characters from Value. If Value is DBNull, returns DefaultDbl (or 0 if not supplied)
        On Error Resume Next
        NZDbl = DefaultDbl
        If IsDBNull(Value) = False Then NZDbl = CDbl(Value)
    End Function

    Friend Function NZDec(Value As Object, Optional DefaultValue As Decimal = 0) As Decimal
        On Error Resume Next
        NZDec = DefaultValue
        If IsDBNull(Value) = False Then NZDec = CDec(Value)
    End Function

    Friend Function NZDate(Value As Object, DefaultDate As Date) As Date
        'Returns a Date value out of a DB field
        On Error Resume Next
        If Len(Value) > 0 And Value <> "#12:00:00 AM#" Then Return CDate(Value)
        Return If(DefaultDate <> CDate("#12:00:00 AM#"), DefaultDate, CDate(Value))
    End Function

    Friend Function NZBool(Value As Object, Optional DefaultValue As Boolean = False) As Boolean
        'Returns a Boolean from Value. If Value is DBNull, returns DefaultValue (or False if not supplied)
        On Error Resume Next
        NZBool = DefaultValue
        If IsDBNull(Value) = False Then NZBool = CBool(Value)
    End Function

    'Logging functions
    Friend Function Log(strData As String) As Boolean
        On Error GoTo ErrLog
        If Len(LogDir) <= 0 Then LogDir = "C:\Log"
        Dim logFile As String = LogDir & "\iCtrls_" & Format(Today, "d MMM yyyy") & ".txt"
        Dim logWriter As System.IO.TextWriter = File.AppendText(logFile)
        logWriter.Write(Now & " -> " & strData & vbCrLf)
        logWriter.Close()
ErrLog:
        logWriter = Nothing
    End Function

End Module
