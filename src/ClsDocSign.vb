' Signs a PDF on a remote signing server, using the credentials and folders held by a ClsReadData
' instance. The caller builds the object with that data and a test flag, then calls
' AssinarDocumentoPDF once per file. Afterwards NewPDF gives the output path and Mensagem gives
' the outcome. Load the data object with GetDataToSign first, because its signing folder,
' certificate path and keys are read at signing time.
Imports System.IO
Imports System.Net.Http
Imports Eg.Qscd.Client.Cmd
Imports Newtonsoft.Json

Public Class ClsDocSign
    Private m_SignData As ClsReadData
    Private m_Mensagem As String
    Private m_FilePDF As String
    Private m_NewPDF As String
    Private m_Testes As Boolean

    Public ReadOnly Property NewPDF() As String
        Get
            Return m_NewPDF
        End Get
    End Property
    Public ReadOnly Property Mensagem() As String
        Get
            Return m_Mensagem
        End Get
    End Property

    Public Sub New(SignData As ClsReadData, AmbienteTeste As Boolean)
        m_SignData = SignData
        m_Testes = AmbienteTeste
        ' Mensagem keeps this text until a signing attempt replaces it with the success text or
        ' the exception details.
        m_Mensagem = "Não existe documento para assinar..."
    End Sub

    Public Function AssinarDocumentoPDF(PDFFile As String) As Boolean
        Dim bOk As Boolean = False
        Try
            Dim sTmp As String

            m_FilePDF = PDFFile
            ' Drops the last four characters (the extension) and keeps the text after the last
            ' backslash. For example, C:\Docs\Fat123.pdf becomes Fat123, so the output is the
            ' signing folder plus \Fat123_Assinado.pdf.
            sTmp = PDFFile.Substring(0, m_FilePDF.Length - 4)
            Dim parts() As String = sTmp.Split("\")
            Dim sPdf = parts(parts.Length - 1)

            ' NewPDF is set before signing, so it holds the intended path even when Sign fails.
            m_NewPDF = m_SignData.PathSignDoc + "\" + sPdf + "_Assinado.pdf"

            Dim baseUrl As String
            If m_Testes Then
                baseUrl = "https://qscd-dev.digitalsign.pt"
            Else
                baseUrl = "https://qscd.digitalsign.pt"
            End If
            'Chama o Signing Client com os respectivos parâmetros de assinatura
            Dim signer = New ClientServerSigning() With {
                .SourcePlainPdf = m_FilePDF, ' Ficheiro PDF de origem
                .DestinationSignedPdf = m_NewPDF, '  Ficheiro PDF de destino
                .SignatureFieldName = "Assinatura", ' Campo de assinatura
                .CertificateChain = New System.IO.FileStream(m_SignData.Certificado, FileMode.Open, FileAccess.Read),
                .AuthenticationToken = m_SignData.Token, ' Token de autenticação
                .QscdServerBaseAddress = baseUrl, ' URL do Servidor de Assinatura
                .CertificateAlias = m_SignData.certAlias, '  Alias do certificado
                .Seed = m_SignData.AuthorizerID,
                .Secret = m_SignData.AuthorizerSecret, '  Chave secreta
                .HashAlgorithmOID = "2.16.840.1.101.3.4.2.1", '  Algoritmo de Hash Seguro 256-bit
                .Reason = "Validar documento", '  Razão para a assinatura
                .Location = "Gestão Cyraren" ' Localização da assinatura
            }
            signer.Sign()

            m_Mensagem = "Documento assinado com sucesso"
            bOk = True
        Catch ex As Exception
            ' Any failure, such as a missing certificate file or a server error raised by Sign,
            ' returns False with the message and stack trace in Mensagem.
            m_Mensagem = ex.Message
            m_Mensagem = m_Mensagem & vbCrLf + ex.StackTrace
            bOk = False
        End Try
        Return bOk
    End Function

End Class
