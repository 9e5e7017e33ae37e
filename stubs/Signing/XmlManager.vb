' Stand-in for SignXMLSS.Xml.XmlManager, the XML signing client of the remote qualified signing
' device. It contacts no server: Sign checks what the real client needs, then writes the source
' document with one element at the end of its root that records the stand-in signature.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml

Namespace SignXMLSS.Xml
    Public Class XmlManager
        Private ReadOnly m_Credenciais() As String
        Private ReadOnly m_Certificado As String
        Private ReadOnly m_certAlias As String
        Private ReadOnly m_Origem As String
        Private ReadOnly m_Destino As String

        Public Property Mensagem As String = ""

        Public Sub New(bTeste As Boolean, AuthorizerID As String, AuthorizerSecret As String, Token As String, Certificado As String, certAlias As String, sOrigem As String, sDestino As String)
            m_Credenciais = {AuthorizerID, AuthorizerSecret, Token, certAlias}
            m_Certificado = Certificado
            m_certAlias = certAlias
            m_Origem = sOrigem
            m_Destino = sDestino
        End Sub

        Public Function Sign() As Boolean
            If String.IsNullOrEmpty(m_Origem) OrElse Not File.Exists(m_Origem) Then
                Mensagem = "Ficheiro XML não existe: " & m_Origem
                Return False
            End If
            If String.IsNullOrEmpty(m_Certificado) OrElse Not File.Exists(m_Certificado) Then
                Mensagem = "Certificado não existe: " & m_Certificado
                Return False
            End If
            For Each sValor As String In m_Credenciais
                If String.IsNullOrEmpty(sValor) Then
                    Mensagem = "Credenciais de assinatura em falta"
                    Return False
                End If
            Next

            Dim aFonte() As Byte = File.ReadAllBytes(m_Origem)
            Dim oDoc As New XmlDocument With {.PreserveWhitespace = True}
            Try
                Using oStream As New MemoryStream(aFonte)
                    oDoc.Load(oStream)
                End Using
            Catch ex As XmlException
                Mensagem = "Documento XML inválido: " & ex.Message
                Return False
            End Try

            ' No XML-DSig Signature element is written, only this element with the alias and a
            ' SHA-256 of the raw source bytes. A signature validator therefore finds nothing to
            ' verify, unlike a document that the real client signs.
            Dim oAssinatura As XmlElement = oDoc.CreateElement("StandInSignature", "urn:lorvolio:stand-in:signature")
            oAssinatura.SetAttribute("certAlias", m_certAlias)
            Using oSha As SHA256 = SHA256.Create()
                oAssinatura.SetAttribute("sha256", Convert.ToBase64String(oSha.ComputeHash(aFonte)))
            End Using
            oDoc.DocumentElement.AppendChild(oAssinatura)
            oDoc.Save(m_Destino)
            Mensagem = "Documento assinado com sucesso"
            Return True
        End Function
    End Class
End Namespace
