' Stand-in for SQL Server: listens on 127.0.0.1 and speaks just enough TDS (PRELOGIN, LOGIN7, SQL batches)
' for System.Data.SqlClient. It does no SQL work itself: each batch goes to an in-memory SQLite database
' loaded from a seed file, after the few rewrites T-SQL needs there (TdsSql.ToSqlite).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program
    Private Db As SqliteConnection
    Private ReadOnly DbLock As New Object

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServerStandIn PORT SEED.sql")
            Return 2
        End If
        Db = New SqliteConnection("Data Source=:memory:")
        Db.Open()
        Using seed As SqliteCommand = Db.CreateCommand()
            seed.CommandText = File.ReadAllText(args(1))
            seed.ExecuteNonQuery()
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    Private Sub Serve(client As TcpClient)
        Using client
            Dim session As New TdsSession(client.GetStream())
            Try
                Dim type As Byte, payload As Byte() = Nothing
                Do While session.ReadMessage(type, payload)
                    Select Case type
                        Case TdsSession.PreLogin : session.Send(TdsSession.PreLoginAnswer())
                        Case TdsSession.Login7 : session.Send(TdsSession.LoginAnswer())
                        Case TdsSession.SqlBatch : session.Send(RunBatch(TdsSession.BatchText(payload)))
                        Case TdsSession.Attention : session.Send(TdsTokens.Done(TdsTokens.DoneAttention, 0, 0))
                        ' Unlike SQL Server, this answers only plain batches: RPC requests, which
                        ' SqlClient uses for parameterised commands, get an error instead.
                        Case Else : session.Send(TdsTokens.ErrorAndDone("Request type " & type & " is not supported by the stand-in"))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>Runs one batch on SQLite and answers with its result sets, or an ERROR token.</summary>
    Private Function RunBatch(sql As String) As Byte()
        ' All batches from all connections run one at a time on the one shared SQLite connection,
        ' where SQL Server runs them concurrently.
        SyncLock DbLock
            Try
                Using cmd As SqliteCommand = Db.CreateCommand()
                    cmd.CommandText = TdsSql.ToSqlite(sql)
                    Using reader As SqliteDataReader = cmd.ExecuteReader()
                        Dim answer As New MemoryStream
                        Do
                            If reader.FieldCount > 0 Then TdsTokens.WriteResultSet(answer, reader)
                        Loop While reader.NextResult()
                        Dim affected As Integer = reader.RecordsAffected
                        TdsTokens.WriteDone(answer, If(affected >= 0, TdsTokens.DoneCount, 0), 0, Math.Max(affected, 0))
                        Return answer.ToArray()
                    End Using
                End Using
            Catch ex As SqliteException
                Return TdsTokens.ErrorAndDone(ex.Message)
            End Try
        End SyncLock
    End Function
End Module
