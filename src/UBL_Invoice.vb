' Reads and writes an InvoiceType invoice as XML with XmlSerializer, keeping it in Dados between
' calls. ReadXML replaces Dados with the parsed file, and WriteXML saves Dados to a file. Both
' return False on failure and put a message in Mensagem, prefixed with the error category.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Public Class UBL_Invoice
    Private m_dados As New InvoiceType
    Private m_Mensagem As String
    Private m_Ficheiro As String

    Public Property Dados() As InvoiceType
        Get
            Return m_dados
        End Get
        Set(ByVal value As InvoiceType)
            m_dados = value
        End Set
    End Property
    Public Property Mensagem() As String
        Get
            Return m_Mensagem
        End Get
        Set(ByVal value As String)
            m_Mensagem = value
        End Set
    End Property

    Public Function ReadXML(FullNameXml As String) As Boolean
        Dim bOk As Boolean = True
        Dim serializer As New XmlSerializer(GetType(InvoiceType))
        Try
            Using reader As TextReader = New StreamReader(FullNameXml)
                ' Dados is replaced only when deserialisation succeeds, so a failed read leaves
                ' the previous invoice in place.
                m_dados = serializer.Deserialize(reader)
            End Using
        Catch ex As IOException
            m_Mensagem = "Erro IO:" & ex.Message
            bOk = False
        Catch ex As XmlException
            m_Mensagem = "Erro XML:" & ex.Message
            bOk = False
        Catch ex As Exception
            m_Mensagem = "Erro Geral:" & ex.Message
            bOk = False
        End Try
        Return bOk
    End Function

    Public Function WriteXML(FullNameXml As String) As Boolean
        Dim bOk As Boolean = True
        Dim serializer As New XmlSerializer(GetType(InvoiceType))

        Try
            ' The target file is overwritten rather than appended to, and it is written with a
            ' fixed code page instead of the default encoding.
            Using sWriter As New StreamWriter(FullNameXml,
                                            False,
                                            System.Text.Encoding.GetEncoding(28591))
                serializer.Serialize(sWriter, m_dados)
            End Using
        Catch ex As IOException
            m_Mensagem = "Erro IO:" & ex.Message
            bOk = False
        Catch ex As XmlException
            m_Mensagem = "Erro XML:" & ex.Message
            bOk = False
        Catch ex As Exception
            m_Mensagem = "Erro Geral:" & ex.Message
            bOk = False
        End Try

        Return bOk
    End Function

End Class
