Imports System.Text.RegularExpressions

''' <summary>
''' Signing behind the signing gate: ClsReadData in test mode, with DocID and Tabela set, handed to
''' the windows that the start opens, and the DocumentoSign row each signature leaves.
''' </summary>
<Collection("ERP")>
Public Class AssinarTests
    ''' <summary>
    ''' Tipo value that Dados sets as Tabela and that Registo filters on, so the lookup finds the
    ''' DocumentoSign row left for document 1.
    ''' </summary>
    Private Const TABELA As Integer = 3

    ''' <summary>
    ''' Uses the given connection string, or Ligacao when none is passed, always with NIF 509999999
    ''' and DocID 1; bArqBD is passed through and only the database-archive test sets it True.
    ''' </summary>
    Private Shared Function Dados(Optional bArqBD As Boolean = False, Optional sLigacao As String = Nothing) As ClsReadData
        Return New ClsReadData(If(sLigacao, Ligacao), "509999999", True, bArqBD) With {.DocID = 1, .Tabela = TABELA}
    End Function

    ''' <summary>
    ''' Reads the DocumentoSign row for IdDoc 1 and Tipo TABELA; when there is none, Return Nothing
    ''' yields the default tuple (DocSign 0, null strings and bytes).
    ''' </summary>
    Private Shared Function Registo() As (DocSign As Integer, FileSign As String, AuthSign As String, DtHrSign As String, DataFile As Byte())
        Using oCmd As SqlCommand = NovoComando("SELECT DocSign, FileSign, AuthSign, DtHrSign, DataFile FROM DocumentoSign WHERE IdDoc = @p0 AND Tipo = @p1", {1, TABELA})
            ' Disposing the command's connection here closes it once the read ends, so no call
            ' leaves a connection open.
            Using oCmd.Connection
                Using oLeitor As SqlDataReader = oCmd.ExecuteReader()
                    If Not oLeitor.Read() Then Return Nothing
                    ' A DBNull DataFile becomes Nothing, which lets a test assert that no bytes
                    ' were archived.
                    Return (CInt(oLeitor("DocSign")), CStr(oLeitor("FileSign")), CStr(oLeitor("AuthSign")), CStr(oLeitor("DtHrSign")),
                            If(TypeOf oLeitor("DataFile") Is DBNull, Nothing, CType(oLeitor("DataFile"), Byte())))
                End Using
            End Using
        End Using
    End Function

    Private Shared Function NovoXml() As String
        ' Slashes become backslashes, matching the way the ERP writes its file names.
        Dim sFicheiro As String = Path.Combine(NovaPasta(), "FT1.xml").Replace("/", "\")
        ' A minimal UBL Invoice with ID "FT A/1" is enough for the signing window to load and
        ' sign.
        File.WriteAllText(sFicheiro, "<Invoice xmlns=""urn:oasis:names:specification:ubl:schema:xsd:Invoice-2""><ID>FT A/1</ID></Invoice>")
        Return sFicheiro
    End Function

    Private Shared Sub AssinadoPeloStandIn(sFicheiro As String)
        Dim oDoc As New XmlDocument()
        oDoc.Load(sFicheiro)
        ' The signature must be the root's last child, so anything appended after it makes this
        ' check fail.
        Dim oAssinatura As XmlElement = oDoc.DocumentElement.LastChild
        Assert.Equal("StandInSignature", oAssinatura.LocalName)
        Assert.Equal("<TEST_CERT_ALIAS>", oAssinatura.GetAttribute("certAlias"))
    End Sub

    <Fact>
    Public Sub ExportaEAssinaOXml()
        Fatura()
        Dim oInfo As ClsRead = Empresa(1)
        Dim sExport As String = Path.Combine(NovaPasta(), "FT1.xml")
        Dim sEscolhido As String = Path.Combine(NovaPasta(), "FT1-escolhido.xml")
        Dim sAssinado As String = Path.Combine(NovaPasta(), "FT1_assinado.xml")
        ' The exported file and the signed file are separate paths, and the assertions below read
        ' only the signed one.
        Dim oForm As New frmExport(Ligacao, oInfo, Dados(), sExport, sAssinado, True, True)

        ' The file chosen in the save dialog is the one written and signed.
        Dim aDialogos = Correr(oForm, Sub()
                                          oForm.lblNome.Text = sEscolhido
                                          oForm.bt_Export.PerformClick()
                                      End Sub)

        ' Exactly one entry is expected, captioned with the form's own text, and the form ends
        ' hidden.
        Assert.Equal({oForm.Text}, aDialogos)
        Assert.False(oForm.Visible)
        ' The signed file still carries the exported invoice ID, so signing kept the content.
        Assert.Equal("FT A/1", Ler(sAssinado).Doc.SelectSingleNode("/*/cbc:ID", Ler(sAssinado).Ns).InnerText)
        AssinadoPeloStandIn(sAssinado)
        Dim oRegisto = Registo()
        ' After one XML signature DocSign is 2, while the PDF test expects 1 and a second XML
        ' signature expects 3.
        Assert.Equal(2, oRegisto.DocSign)
        ' Without database archiving, FileSign keeps the full path of the signed file.
        Assert.Equal(sAssinado, oRegisto.FileSign)
        Assert.Equal("<TEST_AUTHORIZER_ID>", oRegisto.AuthSign)
        ' The time is stored as text in the form "yyyy-MM-dd HH:mm:ss", for example "2024-03-05
        ' 14:07:09".
        Assert.Matches(New Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}$"), oRegisto.DtHrSign)
    End Sub

    <Fact>
    Public Sub AssinaOPdf()
        Fatura()
        Dim oDados As ClsReadData = Dados()
        ' A GUID in the name keeps each run's PDF distinct, because the signed copy is not placed
        ' in the fresh folder.
        Dim sPdf As String = Path.Combine(NovaPasta(), "Doc" & Guid.NewGuid().ToString("N") & ".pdf").Replace("/", "\")
        ' The smallest PDF header and end marker; the signed file must begin with exactly these
        ' bytes.
        Dim aPdf() As Byte = Text.Encoding.ASCII.GetBytes("%PDF-1.4" & vbLf & "%%EOF" & vbLf)
        File.WriteAllBytes(sPdf, aPdf)
        ' PathSignDoc stays empty behind the gate, so the signed PDF is at the root.
        Dim sAssinado As String = oDados.OutPDFFile(sPdf)
        Try
            Dim oForm As New frmSignPDF("Assinar PDF", oDados, True, sPdf, sAssinado, 5)
            Correr(oForm)
            Assert.Equal(DialogResult.OK, oForm.DialogResult)
            ' As the start does when the window closes with OK.
            Assert.True(oDados.RegistarAssinaturaPDF(sAssinado), oDados.Mensagem)

            Dim aAssinado() As Byte = File.ReadAllBytes(sAssinado)
            ' Signing appends to the file: the original bytes must form the unchanged prefix of
            ' the signed one.
            Assert.Equal(aPdf, aAssinado.Take(aPdf.Length))
            Assert.Contains("campo=Assinatura", Text.Encoding.UTF8.GetString(aAssinado))
            Assert.Equal(1, Registo().DocSign)
        Finally
            ' Removed here because this output sits outside the per-test folder.
            File.Delete(sAssinado)
        End Try
    End Sub

    <Fact>
    Public Sub AssinaOXmlEDepoisVoltaAAssinar()
        Fatura()
        Dim sOrigem As String = NovoXml()
        Dim sAssinado As String = Path.Combine(NovaPasta(), "FT1_assinado.xml")

        ' One pooled connection: the later signature has it only when the first gave it back.
        Dim sUmaLigacao As String = Ligacao & ";Max Pool Size=1;Connect Timeout=3"

        Dim oForm As New frmSignXML("Assinar XML", Dados(sLigacao:=sUmaLigacao), True, sOrigem, sAssinado)
        Correr(oForm)
        Assert.False(oForm.Visible)
        AssinadoPeloStandIn(sAssinado)
        Assert.Equal(2, Registo().DocSign)
        ' The archive flag defaults to False, so the row stores no file bytes.
        Assert.Null(Registo().DataFile)

        ' A later signature updates the row.
        Correr(New frmSignXML("Assinar XML", Dados(sLigacao:=sUmaLigacao), True, sOrigem, sAssinado))
        ' The later signature moves DocSign from 2 to 3.
        Assert.Equal(3, Registo().DocSign)
    End Sub

    <Fact>
    Public Sub ArquivoNaBaseDeDadosGuardaNomeEBytes()
        Fatura()
        Dim sAssinado As String = Path.Combine(NovaPasta(), "FT1_assinado.xml").Replace("/", "\")
        Correr(New frmSignXML("Assinar XML", Dados(True), True, NovoXml(), sAssinado))

        Dim oRegisto = Registo()
        ' With bArqBD True, FileSign holds only the file name rather than the full path, and
        ' DataFile holds the signed file's exact bytes.
        Assert.Equal("FT1_assinado.xml", oRegisto.FileSign)
        Assert.Equal(File.ReadAllBytes(sAssinado), oRegisto.DataFile)
    End Sub

    <Fact>
    Public Sub FalhaDeAssinaturaNaoRegista()
        Fatura()
        Dim oForm As New frmSignXML("Assinar XML", Dados(), True, Path.Combine(NovaPasta(), "nao-existe.xml"), Path.Combine(NovaPasta(), "x.xml"))
        ' The short limit is used because a failed signature keeps the window open, waiting on
        ' BtClose.
        Correr(oForm, iSegundos:=2)
        Assert.True(oForm.BtClose.Visible)
        Assert.StartsWith("Ficheiro XML não existe", oForm.TextBox1.Text)
        ' The failure writes no row at all.
        Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM DocumentoSign")))
        ' It is closed by hand because the failure path leaves it open.
        oForm.Close()

        ' Without Tabela and DocID there is nothing to record.
        Assert.True(New ClsReadData(Ligacao, "509999999", True, False).RegistarAssinaturaXML(NovoXml()))
        ' The call reports success but still writes no row.
        Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM DocumentoSign")))
    End Sub
End Class
