' Stand-in for Eg.Qscd.Client.Cmd.ClientServerSigning, the client of the remote qualified signing
' device. It contacts no server: Sign checks what the real client needs, then writes the source
' PDF with a PDF comment line that records the stand-in signature.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Eg.Qscd.Client.Cmd
    Public Class ClientServerSigning
        Public Property SourcePlainPdf As String
        Public Property DestinationSignedPdf As String
        Public Property SignatureFieldName As String
        Public Property CertificateChain As Stream
        Public Property AuthenticationToken As String
        Public Property QscdServerBaseAddress As String
        Public Property CertificateAlias As String
        Public Property Seed As String
        Public Property Secret As String
        Public Property HashAlgorithmOID As String
        Public Property Reason As String
        Public Property Location As String

        Public Sub Sign()
            If String.IsNullOrEmpty(SourcePlainPdf) OrElse Not File.Exists(SourcePlainPdf) Then
                Throw New FileNotFoundException("PDF de origem não existe", SourcePlainPdf)
            End If
            For Each sValor As String In {AuthenticationToken, Seed, Secret, CertificateAlias}
                If String.IsNullOrEmpty(sValor) Then Throw New ArgumentException("Credenciais de assinatura em falta")
            Next
            If HashAlgorithmOID <> "2.16.840.1.101.3.4.2.1" Then
                Throw New NotSupportedException("Algoritmo de hash não suportado: " & HashAlgorithmOID)
            End If
            Using oChain As Stream = CertificateChain
                oChain.CopyTo(Stream.Null)
            End Using

            Dim aFonte() As Byte = File.ReadAllBytes(SourcePlainPdf)
            Dim sDigest As String
            Using oSha As SHA256 = SHA256.Create()
                sDigest = Convert.ToBase64String(oSha.ComputeHash(aFonte))
            End Using
            ' The line is appended after the end of the source PDF as a PDF comment. No signature
            ' dictionary or field value is written, so a PDF reader sees the output as unsigned,
            ' unlike what the real client produces.
            Dim aLinha() As Byte = Encoding.UTF8.GetBytes(vbLf & "% Assinatura (stand-in): campo=" & SignatureFieldName &
                                                          "; razão=" & Reason & "; local=" & Location & "; sha256=" & sDigest & vbLf)
            Using oOut As New FileStream(DestinationSignedPdf, FileMode.Create, FileAccess.Write)
                oOut.Write(aFonte, 0, aFonte.Length)
                oOut.Write(aLinha, 0, aLinha.Length)
            End Using
        End Sub
    End Class
End Namespace
