''' <summary>
''' Writes the TDS tokens of an answer, little-endian as the protocol wants them.
''' </summary>
Friend Class Tokens
    Private ReadOnly m_Dados As New MemoryStream()
    Private ReadOnly m_Escrita As New BinaryWriter(m_Dados)

    Public Function ToArray() As Byte()
        Return m_Dados.ToArray()
    End Function

    Public Sub Byte1(b As Integer)
        m_Escrita.Write(CByte(b))
    End Sub
    Public Sub Bytes(a() As Byte)
        m_Escrita.Write(a)
    End Sub
    Public Sub UInt16(n As Integer)
        m_Escrita.Write(CUShort(n))
    End Sub
    Public Sub UInt16BE(n As Integer)
        m_Escrita.Write(CByte(n >> 8))
        m_Escrita.Write(CByte(n And &HFF))
    End Sub
    Public Sub UInt32(n As UInteger)
        m_Escrita.Write(n)
    End Sub

    ''' <summary>
    ''' B_VARCHAR: the length in characters in one byte, then UCS-2.
    ''' </summary>
    Public Shared Function BVarChar(s As String) As Byte()
        Dim a() As Byte = Encoding.Unicode.GetBytes(s)
        Return New Byte() {CByte(s.Length)}.Concat(a).ToArray()
    End Function

    Public Sub EnvChange(iTipo As Integer, aNovo() As Byte, aAntigo() As Byte)
        Byte1(&HE3)
        UInt16(1 + aNovo.Length + aAntigo.Length)
        Byte1(iTipo)
        Bytes(aNovo)
        Bytes(aAntigo)
    End Sub

    Public Sub Done(iEstado As Integer, iLinhas As Long)
        Byte1(&HFD)
        UInt16(iEstado)
        ' CurCmd is 0 for every DONE here, where SQL Server puts the token of the command that
        ' ran.
        UInt16(0)
        m_Escrita.Write(iLinhas)
    End Sub

    Public Sub Erro(iNumero As Integer, iClasse As Integer, sMensagem As String)
        Dim aTexto() As Byte = Encoding.Unicode.GetBytes(sMensagem)
        Dim aServidor() As Byte = BVarChar("SqlServer")
        Byte1(&HAA)
        UInt16(4 + 1 + 1 + 2 + aTexto.Length + aServidor.Length + 1 + 4)
        m_Escrita.Write(iNumero)
        ' State is always 1, the procedure name is empty (the 0 byte below) and the line number is
        ' 1, where SQL Server sends the state, procedure and batch line of each error.
        Byte1(1)
        Byte1(iClasse)
        UInt16(sMensagem.Length)
        Bytes(aTexto)
        Bytes(aServidor)
        Byte1(0)
        m_Escrita.Write(1)
    End Sub

    ''' <summary>
    ''' One column value of a ROW token, in the type that COLMETADATA announced for it.
    ''' </summary>
    Public Sub Valor(oTipo As Type, iEscala As Integer, oValor As Object)
        Select Case oTipo
            Case GetType(String), GetType(Byte())
                If oValor Is Nothing Then
                    m_Escrita.Write(ULong.MaxValue)
                    Return
                End If
                Dim a() As Byte = If(TypeOf oValor Is Byte(), CType(oValor, Byte()), Encoding.Unicode.GetBytes(oValor.ToString()))
                m_Escrita.Write(CULng(a.Length))
                If a.Length > 0 Then
                    m_Escrita.Write(a.Length)
                    Bytes(a)
                End If
                m_Escrita.Write(0)
            Case Else
                If oValor Is Nothing Then
                    Byte1(0)
                    Return
                End If
                Select Case oTipo
                    Case GetType(Integer)
                        Byte1(4)
                        m_Escrita.Write(CInt(oValor))
                    Case GetType(Long)
                        Byte1(8)
                        m_Escrita.Write(CLng(oValor))
                    Case GetType(Boolean)
                        Byte1(1)
                        Byte1(If(CBool(oValor), 1, 0))
                    Case GetType(Double)
                        Byte1(8)
                        m_Escrita.Write(CDbl(oValor))
                    Case GetType(DateTime)
                        ' Days since 1900-01-01, then the time in 1/300 of a second.
                        Dim d As DateTime = CDate(oValor)
                        Byte1(8)
                        m_Escrita.Write(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays))
                        m_Escrita.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                    Case GetType(Decimal)
                        ' Sign byte, then the value times 10^scale as a 128-bit integer.
                        Dim n As Decimal = CDec(oValor)
                        Dim aPartes() As Integer = Decimal.GetBits(Decimal.Round(Math.Abs(n) * CDec(Math.Pow(10, iEscala))))
                        Byte1(17)
                        Byte1(If(n < 0, 0, 1))
                        m_Escrita.Write(aPartes(0))
                        m_Escrita.Write(aPartes(1))
                        m_Escrita.Write(aPartes(2))
                        m_Escrita.Write(0)
                End Select
        End Select
    End Sub
End Class

''' <summary>
''' Reads the parts of a request: integers, UCS-2 text and the RPC parameter values.
''' </summary>
Friend Class Leitor
    Private ReadOnly m_Dados() As Byte
    Private m_Pos As Integer

    Public Sub New(aDados() As Byte, iPos As Integer)
        m_Dados = aDados
        m_Pos = iPos
    End Sub

    Public ReadOnly Property Fim As Boolean
        Get
            Return m_Pos >= m_Dados.Length
        End Get
    End Property

    Public Function Byte1() As Integer
        m_Pos += 1
        Return m_Dados(m_Pos - 1)
    End Function
    Public Function UInt16() As Integer
        m_Pos += 2
        Return BitConverter.ToUInt16(m_Dados, m_Pos - 2)
    End Function
    Public Function Int32() As Integer
        m_Pos += 4
        Return BitConverter.ToInt32(m_Dados, m_Pos - 4)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim a(n - 1) As Byte
        Array.Copy(m_Dados, m_Pos, a, 0, n)
        m_Pos += n
        Return a
    End Function
    Public Function Texto(iCaracteres As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(iCaracteres * 2))
    End Function

    ''' <summary>
    ''' TYPE_INFO and value of one RPC parameter: NVARCHAR (PLP when its maximum is 0xFFFF), INTN,
    ''' DECIMALN and IMAGE. Nothing stands for NULL.
    ''' </summary>
    Public Function Valor() As Object
        Dim iTipo As Integer = Byte1()
        Select Case iTipo
            Case &HE7
                Dim iMaximo As Integer = UInt16()
                Bytes(5)
                If iMaximo = &HFFFF Then
                    Dim iTotal As Long = BitConverter.ToInt64(Bytes(8), 0)
                    If iTotal = -1 Then Return Nothing
                    Dim oTexto As New MemoryStream()
                    Do
                        Dim iParte As Integer = Int32()
                        If iParte = 0 Then Exit Do
                        oTexto.Write(Bytes(iParte), 0, iParte)
                    Loop
                    Return Encoding.Unicode.GetString(oTexto.ToArray())
                End If
                Dim iTamanho As Integer = UInt16()
                Return If(iTamanho = &HFFFF, Nothing, Encoding.Unicode.GetString(Bytes(iTamanho)))
            Case &H26
                Byte1()
                Select Case Byte1()
                    Case 0
                        Return Nothing
                    Case 4
                        Return Int32()
                    ' Only 4-byte integers are read, so a tinyint, smallint or bigint parameter is
                    ' refused with NotSupportedException, where SQL Server accepts INTN of 1, 2, 4
                    ' and 8 bytes.
                    Case Else
                        Throw New NotSupportedException("Inteiro de tamanho não suportado")
                End Select
            Case &H6A, &H6C
                Byte1()
                Byte1()
                Dim iEscala As Integer = Byte1()
                Dim iTamanho As Integer = Byte1()
                If iTamanho = 0 Then Return Nothing
                ' Sign byte, then the value times 10^scale as an integer of up to 128 bits.
                Dim bNegativo As Boolean = Byte1() = 0
                Dim aPartes(3) As Integer
                For i As Integer = 0 To (iTamanho - 1) \ 4 - 1
                    aPartes(i) = Int32()
                Next
                Return New Decimal(aPartes(0), aPartes(1), aPartes(2), bNegativo, CByte(iEscala))
            Case &H22
                Int32()
                Dim iTamanho As Integer = Int32()
                Return If(iTamanho = -1, Nothing, Bytes(iTamanho))
            Case Else
                Throw New NotSupportedException("Tipo de parâmetro não suportado: 0x" & iTipo.ToString("X2"))
        End Select
    End Function
End Class
