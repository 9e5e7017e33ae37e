' Stand-in for the ERP's SQL Server. A small TDS 7.4 server on 127.0.0.1 that hands every
' statement on to PostgreSQL through Npgsql, so that System.Data.SqlClient talks to it as it would
' to SQL Server. Usage: SqlServer <port> "<PostgreSQL connection string>" [script.sql ...]
' The scripts (db/schema.sql) run before it listens; each login opens its own PostgreSQL
' connection with the user, password and database that the client sent, on the host and port of
' the connection string given here.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Npgsql

Module Program
    ''' <summary>
    ''' What PostgreSQL lacks of the T-SQL that the program's statements use: LEN and GETDATE, and
    ''' + between strings.
    ''' </summary>
    Private Const FUNCOES As String =
        "CREATE OR REPLACE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';" &
        "CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql AS 'SELECT localtimestamp(0)';" &
        "DO $$ BEGIN CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);" &
        " EXCEPTION WHEN duplicate_function THEN NULL; END $$;"

    Sub Main(args() As String)
        If args.Length < 2 Then
            Console.Error.WriteLine("uso: SqlServer <porta> ""<ligação PostgreSQL>"" [script.sql ...]")
            Environment.Exit(2)
        End If
        Dim oBase As New NpgsqlConnectionStringBuilder(args(1))
        Using oConn As New NpgsqlConnection(oBase.ConnectionString)
            oConn.Open()
            Dim aScripts As New List(Of String) From {FUNCOES}
            For i As Integer = 2 To args.Length - 1
                aScripts.Add(TSql.ParaPostgres(File.ReadAllText(args(i))))
            Next
            For Each sScript As String In aScripts
                Using oCmd As New NpgsqlCommand(sScript, oConn)
                    oCmd.ExecuteNonQuery()
                End Using
            Next
        End Using

        Dim oListener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        oListener.Start()
        Console.WriteLine("SqlServer: a escutar em " & oListener.LocalEndpoint.ToString())
        Do
            Dim oCliente As TcpClient = oListener.AcceptTcpClient()
            Dim oSessao As New Sessao(oCliente, oBase)
            Dim oThread As New Thread(AddressOf oSessao.Correr) With {.IsBackground = True}
            oThread.Start()
        Loop
    End Sub
End Module
