' Holds one company's signing credentials and folders, loads them from the encrypted ConfigDoc
' table, and records signed files in DocumentoSign. In test mode the constructor sets fixed test
' credentials and a certificate beside the executable. GetDataToSign then decrypts each row with
' the NIF, leaving those test credentials in place. Callers set Tabela and DocID before calling
' RegistarAssinaturaPDF or RegistarAssinaturaXML. Each database method opens its own connection in
' m_Conn and closes it before returning.
Imports System.Data.SqlClient
Imports System.IO

Public Class ClsReadData
    Private m_ConnectString As String
    Private m_Conn As SqlConnection
    Private m_NIF As String
    Private m_Ativa As Boolean
    Private m_Token As String
    Private m_AuthorizerID As String
    Private m_AuthorizerSecret As String
    Private m_certAlias As String
    Private m_Certificado As String
    Private m_PathSignDoc As String
    Private m_Mensagem As String
    Private m_Tabela As Integer
    Private m_DocID As Integer
    Private m_UseTeste As Boolean
    Private m_ArquivoBD As Boolean
    Private m_PastaBase As String

    Public Sub New(sConnectStr As String, sNIF As String, bTeste As Boolean, bArqBD As Boolean)
        m_ConnectString = sConnectStr
        m_NIF = sNIF
        m_Ativa = False
        m_Token = ""
        m_AuthorizerID = ""
        m_AuthorizerSecret = ""
        m_certAlias = ""
        m_Certificado = ""
        m_PathSignDoc = ""
        ' -1 in Tabela or DocID means no document is selected, so RegistarAssinatura returns True
        ' without touching the database.
        m_Tabela = - 1
        m_DocID = - 1
        If bTeste Then
            m_Token = "<TEST_AUTH_TOKEN>"
            m_AuthorizerID = "<TEST_AUTHORIZER_ID>"
            m_AuthorizerSecret = "<TEST_AUTHORIZER_SECRET>"
            m_certAlias = "<TEST_CERT_ALIAS>"
            m_Certificado = My.Application.Info.DirectoryPath + "\certificadotestes2021.p7b"

        End If
        m_UseTeste = bTeste
        m_ArquivoBD = bArqBD
        ' In database-archive mode, the certificate and the signed-file folder are placed under
        ' this executable folder instead of the paths stored in the table.
        m_PastaBase = My.Application.Info.DirectoryPath

    End Sub

    Public Property Tabela() As Integer
        Get
            Return m_Tabela
        End Get
        Set(ByVal value As Integer)
            m_Tabela = value
        End Set
    End Property
    Public Property DocID() As Integer
        Get
            Return m_DocID
        End Get
        Set(ByVal value As Integer)
            m_DocID = value
        End Set
    End Property
    Public ReadOnly Property Ativa() As Boolean
        Get
            Return m_Ativa
        End Get
    End Property
    Public ReadOnly Property Token() As String
        Get
            Return m_Token
        End Get
    End Property
    Public ReadOnly Property AuthorizerID() As String
        Get
            Return m_AuthorizerID
        End Get
    End Property
    Public ReadOnly Property AuthorizerSecret() As String
        Get
            Return m_AuthorizerSecret
        End Get
    End Property
    Public ReadOnly Property certAlias() As String
        Get
            Return m_certAlias
        End Get
    End Property
    Public ReadOnly Property Certificado() As String
        Get
            Return m_Certificado
        End Get
    End Property
    Public ReadOnly Property PathSignDoc() As String
        Get
            Return m_PathSignDoc
        End Get
    End Property
    Public ReadOnly Property Mensagem() As String
        Get
            Return m_Mensagem
        End Get
    End Property

    Public Function OutPDFFile(sNameIn As String) As String
        Dim sTmp As String
        Dim sPdf As String
        Dim Rslt As String

        ' Uses the same naming rule as AssinarDocumentoPDF, so C:\A\Doc7.pdf maps to
        ' PathSignDoc\Doc7_Assinado.pdf. PathSignDoc is empty until GetDataToSign has run.
        sTmp = sNameIn.Substring(0, sNameIn.Length - 4)
        Dim parts() As String = sTmp.Split("\")
        sPdf = parts(parts.Length - 1)
        Rslt = m_PathSignDoc + "\" + sPdf + "_Assinado.pdf"

        Return Rslt
    End Function

    Private Function GetBaseName(sName As String) As String
        Dim parts() As String = sName.Split("\")
        Return parts(parts.Length - 1)
    End Function
    Private Function GetBaseDirectory() As String
        Dim sTmp As String
        Dim sRslt As String

        sTmp = My.Application.Info.DirectoryPath
        sRslt = ""
        ' Scans backwards for the last backslash and returns the text before it, which is the
        ' parent of the executable's folder. If there is no backslash, the result is empty.
        For i = sTmp.Length - 1 To 0 Step -1
            If sTmp.Substring(i, 1) = "\" Then
                sRslt = sTmp.Substring(0, i)
                Exit For
            End If
        Next

        Return sRslt
    End Function

    Public Function GetDataToSign() As Boolean
        Dim Rslt As Boolean
        Dim bErro As Boolean = False
        Dim reader As SqlDataReader = Nothing
        Dim sSqlCommand As String
        Dim sChave As String
        Dim sValor As String = ""
        Dim oCript As New cls2004Criptar
        Dim iCount As Integer = 0

        m_Conn = New SqlConnection(m_ConnectString)
        Try

            m_Conn.Open()

            sSqlCommand = "SELECT * FROM ConfigDoc "
            Dim selectCommand As New SqlCommand(sSqlCommand, m_Conn)
            reader = selectCommand.ExecuteReader()

            ' Stops at the first row that fails to decrypt; rows read before it keep the values
            ' they set.
            While reader.Read() And (bErro = False)
                sChave = "" & reader.GetValue(reader.GetOrdinal("CodKey"))
                sValor = "" & reader.GetValue(reader.GetOrdinal("InfoKey"))
                ' Each InfoKey is decrypted with the company NIF as key, and the first 20
                ' characters of the plain text are dropped before use.
                oCript.DoDescrypta(sValor, m_NIF)
                If oCript.Valido Then
                    sValor = oCript.Texto.Substring(20)

                    Select Case sChave
                        ' Each of the seven recognised codes adds one to iCount even when its
                        ' value is not stored, so test mode still reaches the expected count.
                        ' Unrecognised codes neither count nor change anything.
                        Case "001"
                            iCount = iCount + 1
                            m_Ativa = (sValor = "ATIVA")
                        Case "005"
                            iCount = iCount + 1
                            ' In test mode the credential rows are counted but skipped, keeping
                            ' the values the constructor set.
                            If m_UseTeste Then Continue While
                            m_Token = sValor
                        Case "006"
                            iCount = iCount + 1
                            If m_UseTeste Then Continue While
                            m_AuthorizerID = sValor
                        Case "007"
                            iCount = iCount + 1
                            If m_UseTeste Then Continue While
                            m_AuthorizerSecret = sValor
                        Case "008"
                            iCount = iCount + 1
                            If m_UseTeste Then Continue While
                            m_certAlias = sValor
                        Case "100"
                            iCount = iCount + 1
                            If m_UseTeste Then Continue While
                            ' In database-archive mode only the stored file name is kept and
                            ' placed in the executable's folder. For example, D:\Certs\cert.p7b
                            ' becomes the app folder plus \cert.p7b.
                            If m_ArquivoBD Then
                                m_Certificado = m_PastaBase + "\" + GetBaseName(sValor)
                            Else
                                m_Certificado = sValor
                            End If
                        Case "101"
                            iCount = iCount + 1
                            If m_ArquivoBD Then
                                m_PathSignDoc = m_PastaBase + "\FicheirosTmp"
                            Else
                                m_PathSignDoc = sValor
                            End If

                    End Select

                Else
                    bErro = True
                    m_Mensagem = "Falha ao descriptar a chave [" + sChave + "]..."
                End If
            End While

            ' Success needs no decryption failure and exactly seven counted rows. Rows are
            ' counted, not distinct codes, so a repeated code can offset a missing one.
            If (bErro = False) And (iCount <> 7) Then m_Mensagem = "Encontrado um número inválido de itens para a assinatura..."
            m_Conn.Close()

            Rslt = (bErro = False) And (iCount = 7)
        Catch ex As Exception
            m_Conn.Close()
            Rslt = False
            m_Mensagem = ex.Message
        End Try

        Return Rslt
    End Function
    Public Function RegistarAssinaturaPDF(sFilePDFSign As String) As Boolean
        Return RegistarAssinatura(sFilePDFSign, False)
    End Function
    Public Function RegistarAssinaturaXML(sFileXMLSign As String) As Boolean
        Return RegistarAssinatura(sFileXMLSign, True)
    End Function
    Private Function RegistarAssinatura(sFileSign As String, UseXML As Boolean) As Boolean
        Dim Rslt As Boolean = False
        Dim iAffectedRows As Long
        If (m_Tabela < 0) Or (m_DocID <= 0) Then
            Rslt = True
            Return Rslt
        End If

        Dim oCmd As New SqlCommand
        Dim sFileData As Byte()


        Try
            ' This text is set before the work and not cleared on success, so Mensagem is
            ' meaningful only when the result is False.
            m_Mensagem = "Falha ao atualizar documento como enviado..."
            m_Conn = New SqlConnection(m_ConnectString)
            m_Conn.Open()
            sFileData = Nothing
            If m_ArquivoBD Then
                ' In database-archive mode the signed file's bytes are read for storage, and
                ' FileSign keeps only the base name.
                sFileData = System.IO.File.ReadAllBytes(sFileSign)
                sFileSign = GetBaseName(sFileSign)
            End If
            With oCmd
                .Connection = m_Conn
                .CommandType = CommandType.Text
                ' DocSign is incremented, and the timestamp is stored as text in style 120,
                ' yyyy-mm-dd hh:mi:ss.
                .CommandText = "UPDATE DocumentoSign SET DocSign = DocSign + 1 , DtHrSign = CONVERT(NVARCHAR(19), Getdate(), 120) , AuthSign = @AuthSign, FileSign = @FileSign," &
                               " ArqFile = " & IIf(m_ArquivoBD, "1", "0")
                If m_ArquivoBD Then
                    .CommandText = .CommandText + ", DataFile = @MyFile "
                End If
                .CommandText = .CommandText &
                               " WHERE IdDoc = " & m_DocID & " AND Tipo = " & m_Tabela
                .Parameters.Add("@AuthSign", SqlDbType.NVarChar).Value = If(m_AuthorizerID, "")
                .Parameters.Add("@FileSign", SqlDbType.NVarChar).Value = If(sFileSign, "")
                If m_ArquivoBD Then
                    .Parameters.Add("@MyFile", SqlDbType.Image).Value = sFileData
                End If
            End With
            iAffectedRows = oCmd.ExecuteNonQuery()
            ' Zero updated rows means no tracking row exists yet, so one is inserted. DocSign
            ' starts at 1 for a PDF and 2 for an XML, and the insert reuses the parameters already
            ' on oCmd.
            If iAffectedRows = 0 Then
                Dim iTmp As Integer = 1
                If UseXML Then iTmp = 2
                oCmd.CommandType = CommandType.Text
                oCmd.CommandText = "INSERT INTO DocumentoSign ( IdDoc, Tipo, AuthSign, FileSign, DocSign, DtHrSign, OpSign, " +
                       " DocEmail, DtHrEmail, ToEmail, ArqFile) " +
                       " VALUES ( " + _
                       m_DocID.ToString + ", " +
                       m_Tabela.ToString + ", " +
                       "@AuthSign, " +
                       "@FileSign, " +
                       iTmp.ToString + ", " +
                       "CONVERT(NVARCHAR(19), Getdate(), 120)" + ", 0, 0, '', '', 0 " +
                       " )"
                iAffectedRows = oCmd.ExecuteNonQuery()
                ' The insert writes ArqFile 0, so in database-archive mode a second UPDATE sets
                ' ArqFile to 1 and stores the bytes.
                If (iAffectedRows > 0) And m_ArquivoBD Then
                    oCmd.CommandText = "UPDATE DocumentoSign SET ArqFile = 1 , DataFile = @MyFile "
                    oCmd.CommandText = oCmd.CommandText +
                                   " WHERE IdDoc = " + m_DocID.ToString & " AND Tipo = " + m_Tabela.ToString
                    iAffectedRows = oCmd.ExecuteNonQuery()

                End If

            End If

            ' The result reflects the last statement run; in database-archive mode after an
            ' insert, that is the follow-up UPDATE.
            Rslt = (iAffectedRows <> 0)

        Catch ex As Exception
            m_Mensagem = "Registar assinatura:" & ex.Message
            Rslt = False
        Finally
            m_Conn?.Close()
        End Try

        Return Rslt
    End Function

End Class
