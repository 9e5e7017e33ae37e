''' <summary>
''' The export of an FT and an NC through frmExport, as the start opens it, and the rules of
''' ClsDocExp that they rest on.
''' </summary>
<Collection("ERP")>
Public Class ExportarTests

    ''' <summary>
    ''' Runs the export the way the start opens it, with both flags False and the same path as
    ''' export and signed target, then clicks Export.
    ''' </summary>
    Private Shared Function Exportar(oInfo As ClsRead, sFicheiro As String) As frmExport
        Dim oDados As New ClsReadData(Ligacao, oInfo.NIF, False, False)
        Dim oForm As New frmExport(Ligacao, oInfo, oDados, sFicheiro, sFicheiro, False, False)
        Dim aDialogos = Correr(oForm, Sub() oForm.bt_Export.PerformClick())
        ' Exactly one dialog, "Exportar dados XML", is expected; the form is returned so that
        ' callers can inspect it.
        Assert.Equal({"Exportar dados XML"}, aDialogos)
        Return oForm
    End Function

    <Fact>
    Public Sub ObtemOCabecalhoDoDocumento()
        Fatura()
        ' Document 4 has type GR, a type that this message kind refuses.
        Documento(4, 4, "GR")
        Dim oConn As New SqlConnection(Ligacao)
        oConn.Open()
        Dim oExp As New ClsDocExp(oConn, Empresa(1))

        Assert.True(oExp.GetInfoDocumento(1), oExp.Mensagem)
        ' All header fields are compared in one tuple; "FT A/1" corresponds to sigla FT, serie A
        ' and number 1.
        Assert.Equal(("FT", "FT A/1", 1, "FT", "A"), (oExp.Tipo, oExp.NumeroTxt, oExp.DocNumero, oExp.DocSigla, oExp.DocSerie))
        Assert.False(oExp.GetInfoDocumento(4))
        Assert.Equal("Documento não autorizado para para este tipo de mensagem", oExp.Mensagem)
        Assert.False(oExp.GetInfoDocumento(99))
        Assert.Equal("Documento não existe", oExp.Mensagem)
        ' A document that does not exist also clears Tipo to "".
        Assert.Equal("", oExp.Tipo)

        ' A statement that fails reaches the caller with the server's message.
        Sql("ALTER TABLE TipoDocumento RENAME COLUMN SaftTipoDoc TO SaftTipoDocAntigo")
        ' Renaming the column makes the header query fail; Finally restores it because the tests
        ' in this collection share the database.
        Try
            Assert.False(oExp.GetInfoDocumento(1))
            Assert.StartsWith("Obter Documento:", oExp.Mensagem)
            ' The message carries the server's text, which names the missing column.
            Assert.Contains("safttipodoc", oExp.Mensagem)
        Finally
            Sql("ALTER TABLE TipoDocumento RENAME COLUMN SaftTipoDocAntigo TO SaftTipoDoc")
        End Try

        ' A null that fails to convert is reported, and the connection serves the next document.
        Sql("ALTER TABLE Documento ALTER COLUMN TxtNumDocumento DROP NOT NULL")
        Try
            ' A null TxtNumDocumento on document 4 makes the conversion fail, and the failure is
            ' tagged "(G)".
            Sql("UPDATE Documento SET TxtNumDocumento = NULL WHERE IdDocumento = 4")
            Assert.False(oExp.GetInfoDocumento(4))
            Assert.StartsWith("Dados Documento(G):", oExp.Mensagem)
            ' The same connection still loads document 1, so the failed conversion did not leave
            ' it unusable.
            Assert.True(oExp.GetInfoDocumento(1), oExp.Mensagem)
        Finally
            ' Row 4 is deleted before NOT NULL is restored, because the constraint cannot return
            ' while the null remains.
            Sql("DELETE FROM Documento WHERE IdDocumento = 4")
            Sql("ALTER TABLE Documento ALTER COLUMN TxtNumDocumento SET NOT NULL")
        End Try
    End Sub

    <Fact>
    Public Sub ExportaFaturaComPdfAnexo()
        Fatura()
        ' The ERP names files with backslashes; MONO_IOMAP lets them stand.
        Dim sPdf As String = Path.Combine(NovaPasta(), "FT1.pdf").Replace("/", "\")
        ' Eight bytes are written; the test only checks that they come back unchanged after the
        ' base64 round trip.
        File.WriteAllBytes(sPdf, {37, 80, 68, 70, 45, 49, 46, 52})
        Dim sXml As String = Path.Combine(NovaPasta(), "FT1.xml")

        ' Key 15 carries the path of the PDF, which the export embeds as an attachment.
        Exportar(Empresa(1, "15=" & sPdf), sXml)

        Dim x = Ler(sXml)
        Dim Texto = Function(sCaminho As String) x.Doc.SelectSingleNode(sCaminho, x.Ns).InnerText
        Assert.Equal("Invoice", x.Doc.DocumentElement.LocalName)
        Assert.Equal("FT A/1", Texto("/*/cbc:ID"))
        Assert.Equal("2024-03-05", Texto("/*/cbc:IssueDate"))
        Assert.Equal("2024-04-04", Texto("/*/cbc:DueDate"))
        ' The Note nodes are indexed from zero, so the second Note holds the hash marker and the
        ' fifth holds the document's remark.
        Assert.Equal("#HASHCODE@ATCERTIFIEDPROGRAM#0aKv#", x.Doc.SelectNodes("/*/cbc:Note", x.Ns)(1).InnerText)
        Assert.Equal("Obs dois", x.Doc.SelectNodes("/*/cbc:Note", x.Ns)(4).InnerText)
        Assert.Equal("ENC-77", Texto("/*/cac:OrderReference/cbc:ID"))
        Assert.Equal("JFX7-1", Texto("/*/cac:AdditionalDocumentReference/cbc:ID[@schemeID='ANG']"))
        Dim oAnexo As XmlElement = x.Doc.SelectSingleNode("//cac:Attachment/cbc:EmbeddedDocumentBinaryObject", x.Ns)
        ' The attachment carries only the file name, not the folder.
        Assert.Equal("FT1.pdf", oAnexo.GetAttribute("filename"))
        Assert.Equal(File.ReadAllBytes(sPdf), Convert.FromBase64String(oAnexo.InnerText))
        ' The supplier's NIF is written with the PT country prefix.
        Assert.Equal("PT509999999", Texto("//cac:AccountingSupplierParty//cac:PartyTaxScheme/cbc:CompanyID"))
        Assert.Equal("Cliente & Filhos, Lda", Texto("//cac:AccountingCustomerParty//cac:PartyName/cbc:Name"))
        Assert.Equal("PT501234567", Texto("//cac:AccountingCustomerParty//cac:PartyTaxScheme/cbc:CompanyID"))
        Assert.Equal("faturas@cliente.pt", Texto("//cac:AccountingCustomerParty//cbc:EndpointID"))
        Assert.Equal("Armazém Norte", Texto("//cac:Delivery/cac:DeliveryLocation/cbc:ID"))
        Assert.Equal("Rua da Carga 1", Texto("//cac:Delivery//cac:Address/cbc:StreetName"))
        ' One TaxSubtotal per rate, written as category|percent|taxable|tax: 100.00 at 23% gives
        ' 23.00 and 50.00 is exempt, so the net is 150.00 and the payable total is 173.00.
        Assert.Equal("NOR|23.00|100.00|23.00;ISE|0.00|50.00|0.00",
                     String.Join(";", x.Doc.SelectNodes("/*/cac:TaxTotal/cac:TaxSubtotal", x.Ns).Cast(Of XmlNode).Select(
                         Function(n) n.SelectSingleNode("cac:TaxCategory/cbc:ID", x.Ns).InnerText & "|" &
                                     n.SelectSingleNode("cac:TaxCategory/cbc:Percent", x.Ns).InnerText & "|" &
                                     n.SelectSingleNode("cbc:TaxableAmount", x.Ns).InnerText & "|" &
                                     n.SelectSingleNode("cbc:TaxAmount", x.Ns).InnerText)))
        Assert.Equal("150.00", Texto("//cac:LegalMonetaryTotal/cbc:TaxExclusiveAmount"))
        Assert.Equal("173.00", Texto("//cac:LegalMonetaryTotal/cbc:PayableAmount"))
        Dim aLinhas As XmlNodeList = x.Doc.SelectNodes("/*/cac:InvoiceLine", x.Ns)
        Assert.Equal(2, aLinhas.Count)
        Dim oQuantidade As XmlElement = aLinhas(0).SelectSingleNode("cbc:InvoicedQuantity", x.Ns)
        ' Quantities carry three decimals and amounts two; the first line uses unit C62 and the
        ' second uses KG.
        Assert.Equal("2.000", oQuantidade.InnerText)
        Assert.Equal("C62", oQuantidade.GetAttribute("unitCode"))
        Assert.Equal("50.00", aLinhas(0).SelectSingleNode("cac:Price/cbc:PriceAmount", x.Ns).InnerText)
        Assert.Equal("REF100", aLinhas(0).SelectSingleNode("cac:Item/cac:SellersItemIdentification/cbc:ID", x.Ns).InnerText)
        Assert.Equal("KG", aLinhas(1).SelectSingleNode("cbc:InvoicedQuantity/@unitCode", x.Ns).Value)
        Assert.Equal("ISE", aLinhas(1).SelectSingleNode("cac:Item/cac:ClassifiedTaxCategory/cbc:ID", x.Ns).InnerText)
    End Sub

    <Fact>
    Public Sub ExportaNotaDeCreditoComReferenciaAFatura()
        Fatura()
        ' Document 2 is a credit note whose two lines point back, through iOrigem 1, to the
        ' invoice.
        Documento(2, 2, "NC")
        Linha(2, 1, 100, "Devolução cola", 1, 50, iOrigem:=1)
        Linha(2, 2, 101, "Devolução parafuso", 2, 10, 0, "M07", iOrigem:=1)
        Dim sXml As String = Path.Combine(NovaPasta(), "NC2.xml")

        Exportar(Empresa(2), sXml)

        Dim x = Ler(sXml)
        Assert.Equal("CreditNote", x.Doc.DocumentElement.LocalName)
        Assert.Equal("NC A/2", x.Doc.SelectSingleNode("/*/cbc:ID", x.Ns).InnerText)
        ' 381 is the UBL type code for a credit note.
        Assert.Equal("381", x.Doc.SelectSingleNode("/*/cbc:CreditNoteTypeCode", x.Ns).InnerText)
        ' The origin of the lines gives the billing reference FT A/1.
        Assert.Equal("FT A/1", x.Doc.SelectSingleNode("/*/cac:BillingReference/cac:InvoiceDocumentReference/cbc:ID", x.Ns).InnerText)
        Assert.Equal("Pronto pagamento", x.Doc.SelectSingleNode("/*/cac:PaymentTerms/cbc:Note", x.Ns).InnerText)
        ' Without a DocumentoCarga row no LocalEntrega matches: the customer's address is used.
        Assert.Equal("Cais 3", x.Doc.SelectSingleNode("//cac:Delivery/cac:DeliveryLocation/cbc:ID", x.Ns).InnerText)
        Assert.Equal("Rua do Cliente 5", x.Doc.SelectSingleNode("//cac:Delivery//cac:Address/cbc:StreetName", x.Ns).InnerText)
        Dim aLinhas As XmlNodeList = x.Doc.SelectNodes("/*/cac:CreditNoteLine", x.Ns)
        Assert.Equal(2, aLinhas.Count)
        Assert.Equal("1.000", aLinhas(0).SelectSingleNode("cbc:CreditedQuantity", x.Ns).InnerText)
        Assert.Equal("Devolução parafuso", aLinhas(1).SelectSingleNode("cac:Item/cbc:Name", x.Ns).InnerText)
        Assert.Equal("KG", aLinhas(1).SelectSingleNode("cbc:CreditedQuantity/@unitCode", x.Ns).Value)

        ' CIUSLine 0 writes the last product line too; a matching delivery place gives its name.
        Sql("INSERT INTO DocumentoCarga (IdDocumento, Tipo, Morada, Localidade, CPostal, Pais) VALUES (2, 1, @p0, @p1, @p2, @p3)",
            "Rua da Carga 1", "Porto", "40000000", "PT")
        ' The export is loaded directly, bypassing the window, with key 14 set to 0 so that
        ' CIUSLine is 0.
        Dim oExp As ClsDocExp = Carregar(Empresa(2, "14=0"), 2)
        Assert.True(oExp.LoadDocumentoNC(), oExp.Mensagem)
        ' The count is taken on the raw XML text, so both credit lines must be present.
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(oExp.DadosXML, "<cac:CreditNoteLine>").Count)
        ' The DocumentoCarga address matches a delivery place, and that place's name replaces the
        ' customer's address.
        Assert.Contains(">Armazém Norte<", oExp.DadosXML)
    End Sub

    <Fact>
    Public Sub AgrupaLinhasDeTextoConformeCIUSLine()
        Fatura()
        ' For each invoice line, returns its Note texts joined with "+", so the grouping of text
        ' lines shows as one string per line.
        Dim LerNotas = Function(sCIUSLine As String)
                           Dim x = XmlDaFatura(Empresa(1, "14=" & sCIUSLine))
                           Return x.Doc.SelectNodes("/*/cac:InvoiceLine", x.Ns).Cast(Of XmlNode).Select(
                               Function(l) String.Join("+", l.SelectNodes("cbc:Note", x.Ns).Cast(Of XmlNode).Select(Function(n) n.InnerText))).ToArray()
                       End Function

        ' CIUSLine 1: a text line leads the note of the next product line.
        Assert.Equal({"Cola branca", "Lote 7+Parafuso"}, LerNotas("1"))
        ' CIUSLine 0: a text line joins the note of the product line before it, and the last
        ' product line is written too.
        Assert.Equal({"Cola branca+Lote 7", "Parafuso"}, LerNotas("0"))
    End Sub

    <Fact>
    Public Sub IsencaoDaTaxaZero()
        Fatura()
        Dim Isencoes = Function()
                           Dim x = XmlDaFatura(Empresa(1))
                           Dim Valores = Function(sCaminho As String) String.Join("|", x.Doc.SelectNodes(sCaminho, x.Ns).Cast(Of XmlNode).Select(Function(n) n.InnerText))
                           Return (Documento:=Valores("//cac:TaxSubtotal/cac:TaxCategory/cbc:*[starts-with(local-name(), 'TaxExemption')]"),
                                   Linha:=Valores("//cac:InvoiceLine[cbc:ID='003']/cac:Item/cac:AdditionalItemProperty/cbc:Value"),
                                   Outras:=x.Doc.SelectNodes("//cac:InvoiceLine[cbc:ID='001']/cac:Item/cac:AdditionalItemProperty", x.Ns).Count)
                       End Function

        Dim oM07 = Isencoes()
        ' Both the document and the zero-rate line report M07 with the same reason text.
        Assert.Equal("M07|Isento artigo 9.º do CIVA", oM07.Documento)
        Assert.Equal("M07|Isento artigo 9.º do CIVA", oM07.Linha)
        Assert.Equal(0, oM07.Outras)
        ' The line's exemption wins over the document's, and its AT code over its own code; the
        ' document's reason is looked up under the chosen code.
        Sql("UPDATE LinhaDocumento SET CodIIvaLinhaDoc = @p0 WHERE NumLinhaDoc = 3", "X99")
        Dim oX99 = Isencoes()
        ' X99 resolves to the AT code M40; the line shows "Não sujeito", while the document's
        ' reason comes out empty.
        Assert.Equal("M40|", oX99.Documento)
        Assert.Equal("M40|Não sujeito", oX99.Linha)
    End Sub

    <Fact>
    Public Sub PdfEmFaltaFalhaAExportacao()
        Fatura()
        ' Key 15 names a PDF that does not exist in the fresh folder.
        Dim oExp As ClsDocExp = Carregar(Empresa(1, "15=" & Path.Combine(NovaPasta(), "nao-existe.pdf").Replace("/", "\")), 1)
        ' The load fails before any XML is produced, so DadosXML stays "".
        Assert.False(oExp.LoadDocumentoFT(New InvoiceType))
        Assert.StartsWith("Documento PDF não existe (F):", oExp.Mensagem)
        Assert.Equal("", oExp.DadosXML)
    End Sub

    <Fact>
    Public Sub JanelaSoExportaFTeNC()
        Fatura()
        ' A document of type ND cannot be exported.
        Documento(3, 3, "ND")
        Dim Abrir = Function(iDoc As Integer)
                        Dim oInfo As ClsRead = Empresa(iDoc)
                        Dim oForm As New frmExport(Ligacao, oInfo, New ClsReadData(Ligacao, oInfo.NIF, False, False), "x.xml", "x.xml", False, False)
                        ' Show runs the form's load, which sets the labels and the button; after
                        ' Close the controls can still be read.
                        oForm.Show()
                        oForm.Close()
                        Return oForm
                    End Function

        Dim oND As frmExport = Abrir(3)
        Assert.Equal("ND: tipo de exportação não disponível...", oND.lblInfo.Text)
        ' The refusal is shown in red and the Export button stays disabled.
        Assert.Equal(Color.Red, oND.lblInfo.BackColor)
        Assert.False(oND.bt_Export.Enabled)
        Dim oFT As frmExport = Abrir(1)
        Assert.Equal("FT A/1", oFT.lblDoc.Text)
        Assert.True(oFT.bt_Export.Enabled)
    End Sub
End Class
