Imports System.Net.Sockets
Imports Npgsql

''' <summary>
''' One client connection: reads TDS messages, runs them on its own PostgreSQL connection and
''' answers with TDS tokens. Only what SqlClient uses here: PRELOGIN without encryption, LOGIN7,
''' SQL batches, RPC sp_executesql with NVarChar, Int and Image parameters, and attention.
''' </summary>
Friend Class Sessao
    Private Const PACOTE As Integer = 4096
    ' Latin1_General_CI_AS: LCID 1033 with the case-insensitive flags, sort id 0.
    Private Shared ReadOnly COLACAO() As Byte = {&H9, &H4, &HD0, &H0, &H0}
    Private Const DONE_MORE As Integer = &H1, DONE_ERROR As Integer = &H2, DONE_COUNT As Integer = &H10, DONE_ATTN As Integer = &H20

    Private ReadOnly m_Cliente As TcpClient
    Private ReadOnly m_Stream As NetworkStream
    Private ReadOnly m_Base As NpgsqlConnectionStringBuilder
    Private m_Pg As NpgsqlConnection

    Public Sub New(oCliente As TcpClient, oBase As NpgsqlConnectionStringBuilder)
        m_Cliente = oCliente
        m_Stream = oCliente.GetStream()
        m_Base = oBase
    End Sub

    Public Sub Correr()
        Try
            Do
                Dim iTipo As Integer
                Dim aDados() As Byte = LerMensagem(iTipo)
                If aDados Is Nothing Then Exit Do
                Dim oResposta As New Tokens()
                Try
                    ' Message types not listed here, such as transaction manager requests, get one
                    ' empty end-of-message packet with no tokens, where SQL Server would answer
                    ' them.
                    Select Case iTipo
                        Case &H12
                            PreLogin(oResposta)
                        Case &H10
                            Login(aDados, oResposta)
                        Case &H1
                            Dim iInicio As Integer = BitConverter.ToInt32(aDados, 0)
                            Executar(Encoding.Unicode.GetString(aDados, iInicio, aDados.Length - iInicio), Nothing, oResposta)
                        Case &H3
                            Rpc(aDados, oResposta)
                        Case &H6
                            oResposta.Done(DONE_ATTN, 0)
                    End Select
                Catch ex As Exception When TypeOf ex Is NpgsqlException OrElse TypeOf ex Is NotSupportedException
                    ' PostgreSQL's own text, without the SQLSTATE that Message puts in front.
                    oResposta = New Tokens()
                    ' Every failure becomes error number 50000 with class 16, where SQL Server
                    ' reports its own number for each error, so SqlException.Number is always
                    ' 50000 here.
                    oResposta.Erro(50000, 16, If(TryCast(ex, PostgresException)?.MessageText, ex.Message))
                    oResposta.Done(DONE_ERROR, 0)
                End Try
                Enviar(oResposta.ToArray())
            Loop
        Catch ex As IOException
            ' The client went away.
        Finally
            m_Pg?.Dispose()
            m_Cliente.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads packets up to the one marked end of message; Nothing when the client closed.
    ''' </summary>
    Private Function LerMensagem(ByRef iTipo As Integer) As Byte()
        Dim oMensagem As New MemoryStream()
        Dim aCabecalho(7) As Byte
        Do
            If Not LerTudo(aCabecalho) Then Return Nothing
            iTipo = aCabecalho(0)
            Dim aCorpo(((CInt(aCabecalho(2)) << 8) Or aCabecalho(3)) - 9) As Byte
            If Not LerTudo(aCorpo) Then Return Nothing
            oMensagem.Write(aCorpo, 0, aCorpo.Length)
            If (aCabecalho(1) And 1) <> 0 Then Return oMensagem.ToArray()
        Loop
    End Function

    Private Function LerTudo(aBuffer() As Byte) As Boolean
        Dim iLido As Integer = 0
        While iLido < aBuffer.Length
            Dim n As Integer = m_Stream.Read(aBuffer, iLido, aBuffer.Length - iLido)
            If n = 0 Then Return False
            iLido += n
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a tabular result split into packets, the last one marked end of message.
    ''' </summary>
    Private Sub Enviar(aDados() As Byte)
        Dim iPos As Integer = 0
        Dim iNumero As Integer = 1
        Do
            Dim iParte As Integer = Math.Min(PACOTE - 8, aDados.Length - iPos)
            Dim bUltimo As Boolean = iPos + iParte >= aDados.Length
            Dim iTotal As Integer = iParte + 8
            ' Bytes 4 and 5 carry the session id, always 0 here, where SQL Server puts the SPID it
            ' gave the session.
            Dim aCabecalho() As Byte = {&H4, CByte(If(bUltimo, 1, 0)), CByte(iTotal >> 8), CByte(iTotal And &HFF), 0, 0, CByte(iNumero And &HFF), 0}
            m_Stream.Write(aCabecalho, 0, 8)
            m_Stream.Write(aDados, iPos, iParte)
            iPos += iParte
            iNumero += 1
            If bUltimo Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Answers VERSION, ENCRYPTION = NOT_SUP (so no TLS), INSTOPT, THREADID and MARS off.
    ''' </summary>
    Private Sub PreLogin(oResposta As Tokens)
        Dim aOpcoes() As (Token As Byte, Valor As Byte()) = {
            (0, New Byte() {16, 0, &H7, &HD0, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}), (3, New Byte() {0, 0, 0, 0}), (4, New Byte() {0})}
        Dim iOffset As Integer = aOpcoes.Length * 5 + 1
        For Each oOpcao In aOpcoes
            oResposta.Byte1(oOpcao.Token)
            oResposta.UInt16BE(iOffset)
            oResposta.UInt16BE(oOpcao.Valor.Length)
            iOffset += oOpcao.Valor.Length
        Next
        oResposta.Byte1(&HFF)
        For Each oOpcao In aOpcoes
            oResposta.Bytes(oOpcao.Valor)
        Next
    End Sub

    ''' <summary>
    ''' LOGIN7: user, password and database open the PostgreSQL connection, so PostgreSQL checks
    ''' them. A refusal is an ERROR token, as SQL Server's login failure.
    ''' </summary>
    Private Sub Login(aDados() As Byte, oResposta As Tokens)
        Dim Campo = Function(iPos As Integer) Encoding.Unicode.GetString(aDados, BitConverter.ToUInt16(aDados, iPos), BitConverter.ToUInt16(aDados, iPos + 2) * 2)
        Dim sUtilizador As String = Campo(40)
        Dim sBaseDados As String = Campo(68)
        ' The protocol's password bytes: each one had its nibbles swapped and was XORed with 0xA5.
        Dim aSenha() As Byte = New Byte(BitConverter.ToUInt16(aDados, 46) * 2 - 1) {}
        Array.Copy(aDados, BitConverter.ToUInt16(aDados, 44), aSenha, 0, aSenha.Length)
        For i As Integer = 0 To aSenha.Length - 1
            Dim b As Integer = aSenha(i) Xor &HA5
            aSenha(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next

        Dim oLigacao As New NpgsqlConnectionStringBuilder(m_Base.ConnectionString) With {
            .Username = sUtilizador, .Password = Encoding.Unicode.GetString(aSenha)}
        If sBaseDados.Length > 0 Then oLigacao.Database = sBaseDados
        Try
            m_Pg?.Dispose()
            m_Pg = New NpgsqlConnection(oLigacao.ConnectionString)
            m_Pg.Open()
        Catch ex As NpgsqlException
            m_Pg = Nothing
            oResposta.Erro(18456, 14, "Login failed for user '" & sUtilizador & "'. " & ex.Message)
            oResposta.Done(DONE_ERROR, 0)
            Return
        End Try

        oResposta.EnvChange(1, Tokens.BVarChar(m_Pg.Database), Tokens.BVarChar(""))
        Dim aColacao() As Byte = New Byte(COLACAO.Length) {}
        aColacao(0) = CByte(COLACAO.Length)
        COLACAO.CopyTo(aColacao, 1)
        oResposta.EnvChange(7, aColacao, New Byte() {0})
        Dim aNome() As Byte = Tokens.BVarChar("SqlServer stand-in")
        oResposta.Byte1(&HAD)
        oResposta.UInt16(1 + 4 + aNome.Length + 4)
        oResposta.Byte1(1)
        oResposta.Bytes(New Byte() {&H74, 0, 0, &H4})
        oResposta.Bytes(aNome)
        oResposta.Bytes(New Byte() {16, 0, &H7, &HD0})
        oResposta.Done(0, 0)
    End Sub

    ''' <summary>
    ''' RPC sp_executesql: the statement, the declarations (not needed: Npgsql binds by name), then
    ''' the named values.
    ''' </summary>
    Private Sub Rpc(aDados() As Byte, oResposta As Tokens)
        Dim oLer As New Leitor(aDados, BitConverter.ToInt32(aDados, 0))
        Dim iNome As Integer = oLer.UInt16()
        Dim sProc As String = If(iNome = &HFFFF, "#" & oLer.UInt16().ToString(), oLer.Texto(iNome))
        If sProc <> "#10" AndAlso Not sProc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Throw New NotSupportedException("Procedimento não suportado: " & sProc)
        End If
        oLer.UInt16()
        Dim aValores As New List(Of (Nome As String, Valor As Object))
        While Not oLer.Fim
            Dim sNome As String = oLer.Texto(oLer.Byte1())
            oLer.Byte1()
            aValores.Add((sNome, oLer.Valor()))
        End While
        Executar(CStr(aValores(0).Valor), aValores.Skip(2).ToList(), oResposta)
    End Sub

    ''' <summary>
    ''' Runs the statement on PostgreSQL. Each result set is COLMETADATA, ROW tokens and DONE with
    ''' its row count; a statement without one ends with DONE and the rows it changed.
    ''' </summary>
    Private Sub Executar(sSql As String, aValores As List(Of (Nome As String, Valor As Object)), oResposta As Tokens)
        If m_Pg Is Nothing Then Throw New NotSupportedException("Sessão sem login")
        Using oCmd As New NpgsqlCommand(TSql.ParaPostgres(sSql), m_Pg)
            If aValores IsNot Nothing Then
                For Each oValor In aValores
                    oCmd.Parameters.AddWithValue(oValor.Nome.TrimStart("@"c), If(oValor.Valor, DBNull.Value))
                Next
            End If
            Using oLeitor As NpgsqlDataReader = oCmd.ExecuteReader()
                Dim bResultados As Boolean = False
                Do
                    If oLeitor.FieldCount > 0 Then
                        bResultados = True
                        EnviarResultado(oLeitor, oResposta)
                    End If
                Loop While oLeitor.NextResult()
                If bResultados Then
                    oResposta.Done(0, 0)
                Else
                    ' One DONE closes the whole batch with the total that Npgsql reports for all
                    ' its statements, where SQL Server sends a DONE for each statement with its
                    ' own count.
                    oResposta.Done(DONE_COUNT, Math.Max(oLeitor.RecordsAffected, 0))
                End If
            End Using
        End Using
    End Sub

    Private Sub EnviarResultado(oLeitor As NpgsqlDataReader, oResposta As Tokens)
        Dim aLinhas As New List(Of Object())
        While oLeitor.Read()
            Dim aLinha(oLeitor.FieldCount - 1) As Object
            oLeitor.GetValues(aLinha)
            aLinhas.Add(aLinha)
        End While
        Dim oEsquema = oLeitor.GetColumnSchema()
        Dim aTipos(oLeitor.FieldCount - 1) As Type
        Dim aEscalas(oLeitor.FieldCount - 1) As Integer

        oResposta.Byte1(&H81)
        oResposta.UInt16(oLeitor.FieldCount)
        For i As Integer = 0 To oLeitor.FieldCount - 1
            aTipos(i) = oLeitor.GetFieldType(i)
            ' User type 0 and flags 1 (nullable) go out for every column, where SQL Server reports
            ' each column's real nullability and identity or computed flags.
            oResposta.UInt32(0)
            oResposta.UInt16(1)
            Select Case aTipos(i)
                Case GetType(Integer), GetType(Short)
                    aTipos(i) = GetType(Integer)
                    oResposta.Bytes(New Byte() {&H26, 4})
                Case GetType(Long)
                    oResposta.Bytes(New Byte() {&H26, 8})
                Case GetType(Decimal)
                    ' The column's scale, or for numeric without one the largest scale among its values.
                    Dim iColuna As Integer = i
                    aEscalas(i) = If(oEsquema(i).NumericScale, aLinhas.Where(Function(l) TypeOf l(iColuna) Is Decimal).
                                     Select(Function(l) (Decimal.GetBits(CDec(l(iColuna)))(3) >> 16) And &HFF).DefaultIfEmpty(0).Max())
                    ' Precision is always 38 here, where SQL Server announces the column's
                    ' declared precision; only the scale follows the column.
                    oResposta.Bytes(New Byte() {&H6A, 17, 38, CByte(aEscalas(i))})
                Case GetType(Boolean)
                    oResposta.Bytes(New Byte() {&H68, 1})
                Case GetType(Double), GetType(Single)
                    aTipos(i) = GetType(Double)
                    oResposta.Bytes(New Byte() {&H6D, 8})
                Case GetType(DateTime)
                    oResposta.Bytes(New Byte() {&H6F, 8})
                Case GetType(Byte())
                    oResposta.Bytes(New Byte() {&HA5, &HFF, &HFF})
                Case Else
                    aTipos(i) = GetType(String)
                    ' Text and every unlisted type are announced as NVARCHAR(MAX) with the fixed
                    ' collation and sent as their ToString text. SQL Server instead announces the
                    ' declared length and the real type, such as uniqueidentifier.
                    oResposta.Bytes(New Byte() {&HE7, &HFF, &HFF})
                    oResposta.Bytes(COLACAO)
            End Select
            oResposta.Bytes(Tokens.BVarChar(oLeitor.GetName(i)))
        Next

        For Each aLinha As Object() In aLinhas
            oResposta.Byte1(&HD1)
            For i As Integer = 0 To aLinha.Length - 1
                oResposta.Valor(aTipos(i), aEscalas(i), If(TypeOf aLinha(i) Is DBNull, Nothing, aLinha(i)))
            Next
        Next
        oResposta.Done(DONE_MORE Or DONE_COUNT, aLinhas.Count)
    End Sub
End Class
