''' <summary>
''' The typed invoice written and read by UBL_Invoice, and GetNotas.
''' </summary>
<Collection("ERP")>
Public Class UblTests

    <Fact>
    Public Sub EscreveELeAFaturaTipada()
        ' Fatura runs before Carregar, whose ClsDocExp fills the typed InvoiceType through
        ' LoadDocumentoFT; if that returns False, the assertion shows the reason from Mensagem.
        Fatura()
        Dim oExp As ClsDocExp = Carregar(Empresa(1), 1)
        Dim oInvoice As New InvoiceType
        Assert.True(oExp.LoadDocumentoFT(oInvoice), oExp.Mensagem)
        Dim sFicheiro As String = Path.Combine(NovaPasta(), "FT1-ubl.xml")

        ' UBL_Invoice writes whatever InvoiceType is set as Dados, and WriteXML reports failure by
        ' returning False with the reason in Mensagem.
        Dim oEscrita As New UBL_Invoice With {.Dados = oInvoice}
        Assert.True(oEscrita.WriteXML(sFicheiro), oEscrita.Mensagem)

        ' The declaration must be the very first text of the file, and the file is read with the
        ' single-byte encoding it declares so that accented text compares exactly.
        Assert.StartsWith("<?xml version=""1.0"" encoding=""iso-8859-1""?>", File.ReadAllText(sFicheiro, Text.Encoding.GetEncoding(28591)))
        ' Ler gives a parsed document and a namespace manager, and the XPath queries below depend
        ' on its cac and cbc prefixes.
        Dim x = Ler(sFicheiro)
        Assert.Equal("urn:oasis:names:specification:ubl:schema:xsd:Invoice-2", x.Doc.DocumentElement.NamespaceURI)
        Assert.Equal("Armazém Norte", x.Doc.SelectSingleNode("/*/cac:Delivery/cac:DeliveryLocation/cbc:ID", x.Ns).InnerText)
        Assert.Equal("EUR", x.Doc.SelectSingleNode("/*/cac:LegalMonetaryTotal/cbc:PayableAmount/@currencyID", x.Ns).Value)

        ' A fresh UBL_Invoice proves that every value below comes from the file and not from the
        ' writer's Dados.
        Dim oLeitura As New UBL_Invoice
        Assert.True(oLeitura.ReadXML(sFicheiro), oLeitura.Mensagem)
        With oLeitura.Dados
            Assert.Equal("FT A/1", .ID.Value)
            Assert.Equal(New Date(2024, 3, 5), .IssueDate.Value)
            Assert.Equal(New Date(2024, 4, 4), .DueDate.Value)
            Assert.Equal("Empresa Teste, SA", .AccountingSupplierParty.Party.PartyName.Name.Value)
            Assert.Equal("PT509999999", .AccountingSupplierParty.Party.PartyTaxScheme.CompanyID.Value)
            Assert.Equal("Cliente & Filhos, Lda", .AccountingCustomerParty.Party.PartyName.Name.Value)
            Assert.Equal(New Date(2024, 3, 6), .Delivery(0).ActualDeliveryDate.Value)
            ' Tax subtotals keep their order: the 23% one first, then the 0% one, which carries
            ' the exemption code checked next.
            Assert.Equal({23D, 0D}, .TaxTotal.TaxSubtotal.Select(Function(t) t.TaxCategory.Percent.Value))
            Assert.Equal("M07", .TaxTotal.TaxSubtotal(1).TaxCategory.TaxExemptionReasonCode.Value)
            Assert.Equal(173D, .LegalMonetaryTotal.PayableAmount.Value)
            ' Only two lines come back, with IDs "001" and "003", so index 1 below is the second
            ' of them.
            Assert.Equal({"001", "003"}, .InvoiceLine.Select(Function(l) l.ID.Value))
            ' XML reads a line break in text back as LF.
            Assert.Equal(vbLf & "Lote 7" & vbLf & "Parafuso", .InvoiceLine(1).Note.Value.Replace(vbCr, vbLf))
            Assert.Equal(10D, .InvoiceLine(1).InvoicedQuantity.Value)
            Assert.Equal("KG", .InvoiceLine(1).InvoicedQuantity.unitCode)
            Assert.Equal(5D, .InvoiceLine(1).Price.PriceAmount.Value)
            Assert.Equal("REF101", .InvoiceLine(1).Item.SellersItemIdentification.ID.Value)
        End With
    End Sub

    <Fact>
    Public Sub LeituraQueFalhaDevolveFalsoEMensagem()
        Dim oUbl As New UBL_Invoice
        ' A missing file makes ReadXML return False with a message in the IO category.
        Assert.False(oUbl.ReadXML(Path.Combine(NovaPasta(), "nao-existe.xml")))
        Assert.StartsWith("Erro IO:", oUbl.Mensagem)

        Dim sNotaCredito As String = Path.Combine(NovaPasta(), "NC.xml")
        ' A well-formed UBL document with a different root is rejected under the general category,
        ' not the IO one.
        File.WriteAllText(sNotaCredito, "<CreditNote xmlns=""urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2"" />")
        Assert.False(oUbl.ReadXML(sNotaCredito))
        Assert.StartsWith("Erro Geral:", oUbl.Mensagem)

        ' A write that fails partway gives the file back: the next write to it succeeds.
        Dim sFicheiro As String = Path.Combine(NovaPasta(), "FT1.xml")
        ' Dados already exists on a new UBL_Invoice, and the appended character makes WriteXML
        ' fail with a general error.
        oUbl.Dados.ID = New IDType With {.Value = "FT A/" & ChrW(&HD800)}
        Assert.False(oUbl.WriteXML(sFicheiro))
        Assert.StartsWith("Erro Geral:", oUbl.Mensagem)
        oUbl.Dados.ID.Value = "FT A/1"
        Assert.True(oUbl.WriteXML(sFicheiro), oUbl.Mensagem)
    End Sub

    <Fact>
    Public Sub SeparaNotasEmQuatroLinhas()
        Dim oNotas As New GetNotas()
        ' CRLF, LF and CR all count as line breaks, and the fourth line keeps only the text before
        ' its first space, so "3000-123 Coimbra" yields "3000-123".
        Assert.True(oNotas.Processa("Maria Silva" & vbCrLf & "Rua das Flores 3" & vbLf & "Coimbra" & vbCr & "3000-123 Coimbra"))
        Assert.Equal({"Maria Silva", "Rua das Flores 3", "Coimbra", "3000-123"}, {oNotas.Nome, oNotas.Morada, oNotas.City, oNotas.CPostal})

        ' Reusing the object with only two lines clears City and CPostal to empty strings, and
        ' Processa still returns True.
        Assert.True(oNotas.Processa("Só o nome" & vbLf & "Rua 1"))
        Assert.Equal({"Só o nome", "Rua 1", "", ""}, {oNotas.Nome, oNotas.Morada, oNotas.City, oNotas.CPostal})
    End Sub
End Class
