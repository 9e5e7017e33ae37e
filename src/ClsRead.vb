' Loads company details and a PDF path from the keyed text file PrgCIUS.txt. The file is read from
' the folder given to the constructor, or from the application folder by default. ReadFile resets
' every field, then parses lines of the form NN=value, where the two-character code picks the
' field, and the read-only properties expose the result. An IO failure is reported through the
' False return and Mensagem, and fields parsed before the failure keep their values.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Public Class ClsRead
    Private m_Empresa As String
    Private m_Morada As String
    Private m_Cidade As String
    Private m_CPostal As String
    Private m_NIF As String
    Private m_Pais As String
    Private m_Path As String
    Private m_CSCity As String
    Private m_CSNumero As String
    Private m_CSocial As Decimal
    Private m_DocID As Integer
    Private m_eSPapID As String
    Private m_eSPapOK As Boolean
    Private m_Telefone As String
    Private m_Email As String
    Private m_CIUSLine As Integer
    Private m_FilePDF As String

    Private m_Mensagem As String

    ''' <summary>
    ''' Resets every parsed field so values from an earlier ReadFile call never carry into a new
    ''' one. CIUSLine defaults to 1, not 0, and m_Path is left untouched.
    ''' </summary>
    Private Sub Inicializar()

        m_Empresa = ""
        m_Morada = ""
        m_Cidade = ""
        m_CPostal = ""
        m_NIF = ""
        m_Pais = ""
        m_CSCity = ""
        m_CSNumero = ""
        m_CSocial = Decimal.Zero
        m_DocID = 0
        m_eSPapID = ""
        m_eSPapOK = False
        m_Telefone = ""
        m_Email = ""
        m_CIUSLine = 1
        m_FilePDF = ""

        m_Mensagem = ""

    End Sub

    Public Sub New(Path As String)
        m_Path = Path
    End Sub
    Public Sub New()
        m_Path = My.Application.Info.DirectoryPath
    End Sub

    Public ReadOnly Property Mensagem() As String
        Get
            Return m_Mensagem
        End Get
    End Property
    Public ReadOnly Property Empresa() As String
        Get
            Return m_Empresa
        End Get
    End Property
    Public ReadOnly Property Morada() As String
        Get
            Return m_Morada
        End Get
    End Property
    Public ReadOnly Property CPostal() As String
        Get
            Return m_CPostal
        End Get
    End Property
    Public ReadOnly Property NIF() As String
        Get
            Return m_NIF
        End Get
    End Property
    Public ReadOnly Property Cidade() As String
        Get
            Return m_Cidade
        End Get
    End Property
    Public ReadOnly Property Pais() As String
        Get
            Return m_Pais
        End Get
    End Property
    Public ReadOnly Property CSCity() As String
        Get
            Return m_CSCity
        End Get
    End Property
    Public ReadOnly Property CSNumero() As String
        Get
            Return m_CSNumero
        End Get
    End Property
    Public ReadOnly Property CSocial() As Decimal
        Get
            Return m_CSocial
        End Get
    End Property
    Public ReadOnly Property DocID() As Integer
        Get
            Return m_DocID
        End Get
    End Property
    Public ReadOnly Property eSPapID() As String
        Get
            Return m_eSPapID
        End Get
    End Property
    Public ReadOnly Property eSPapOK() As Boolean
        Get
            Return m_eSPapOK
        End Get
    End Property
    Public ReadOnly Property Telefone() As String
        Get
            Return m_Telefone
        End Get
    End Property
    Public ReadOnly Property Email() As String
        Get
            Return m_Email
        End Get
    End Property
    Public ReadOnly Property FilePDF() As String
        Get
            Return m_FilePDF
        End Get
    End Property
    ''' <summary>
    ''' A whitespace-only path counts as absent. Read this only after ReadFile, which guarantees the
    ''' field is at least an empty string.
    ''' </summary>
    Public ReadOnly Property FilePDFExiste() As Boolean
        Get
            Return m_FilePDF.Trim.Length > 0
        End Get
    End Property
    Public ReadOnly Property CIUSLine() As Integer
        Get
            Return m_CIUSLine
        End Get
    End Property

    Public Function ReadFile() As Boolean
        Dim bOK As Boolean = True

        Dim fs As FileStream = Nothing
        Dim sr As StreamReader
        Dim linha As String
        ' 1.5 is only a probe. Formatted with "#.#" under the current culture it gives "1.5" or
        ' "1,5", and the character at index 1 reveals the decimal separator.
        Dim dValue As Decimal = 15 / 10
        Dim sChave As String
        Dim sTemp As String
        Dim sValor As String

        Inicializar()
        Try
            ' FileShare.Read lets other readers keep the file open at the same time, and the text
            ' is decoded with the system default encoding.
            fs = New FileStream(m_Path + "\PrgCIUS.txt", FileMode.Open, FileAccess.Read, FileShare.Read)
            sr = New StreamReader(fs, System.Text.Encoding.Default)
            sr.BaseStream.Seek(0, SeekOrigin.Begin)
            sChave = ""
            sValor = ""
            While sr.Peek() > -1
                linha = sr.ReadLine()
                ' Only lines with "=" at index 2 are parsed; blank or shorter lines are skipped.
                ' When a code appears twice, its last line wins, and unknown codes are ignored.
                If linha.Length > 2 Then
                    sTemp = linha.Substring(2, 1)
                Else
                    sTemp = ""
                End If
                If sTemp = "=" Then
                    sChave = linha.Substring(0, 2)
                    ' The value is everything after the "=", so "01= Empresa X " gives code 01
                    ' and, after Trim, Empresa X.
                    sValor = linha.Substring(3)
                    Select Case sChave
                        Case "01"
                            m_Empresa = sValor.Trim()
                        Case "02"
                            m_Morada = sValor.Trim()
                        Case "03"
                            m_Cidade = sValor.Trim()
                        Case "04"
                            m_CPostal = sValor.Trim()
                        Case "05"
                            m_NIF = sValor.Trim()

                        Case "06"
                            m_CSCity = sValor.Trim()
                        Case "07"
                            m_CSNumero = sValor.Trim()
                        Case "08"
                            '>>>>2018-11-05 Validação do sinal decimal na leitura do dado
                            If dValue.ToString("#.#").Substring(1, 1) = "." Then
                                sValor = sValor.Replace(",", ".")
                            Else
                                sValor = sValor.Replace(".", ",")
                            End If
                            '<<<<2018-11-05
                            m_CSocial = sValor.Trim()
                        Case "09"
                            ' Codes 09 and 14 are converted implicitly from text to Integer, so
                            ' their values must be numeric.
                            m_DocID = sValor.Trim()
                        Case "10"
                            m_eSPapID = sValor.Trim()
                            ' The literal [NONE] means no identifier, so the ID is cleared and
                            ' eSPapOK is False. Any other value, even an empty one, sets eSPapOK
                            ' to True.
                            If m_eSPapID = "[NONE]" Then
                                m_eSPapID = ""
                                m_eSPapOK = False
                            Else
                                m_eSPapOK = True
                            End If
                        Case "11"
                            m_Pais = sValor.Trim()
                        Case "12"
                            m_Telefone = sValor.Trim()
                        Case "13"
                            m_Email = sValor.Trim()
                        Case "14"
                            m_CIUSLine = sValor.Trim()
                        Case "15"
                            m_FilePDF = sValor.Trim()

                    End Select
                End If
            End While
        Catch ex As IOException
            ' Only IOException is turned into the False return and the prefixed message; other
            ' exception types leave the method.
            m_Mensagem = "ERRO AO LER DADOS EMPRESA >" & ex.Message
            bOK = False
        Finally
            ' Closing the FileStream in Finally releases the file whether parsing finished or an
            ' IOException was caught.
            fs?.Close()
        End Try

        Return bOK

    End Function

End Class
