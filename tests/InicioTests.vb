''' <summary>
''' The start's command line, PrgCIUS.txt, the signing gate and the message window.
''' </summary>
<Collection("ERP")>
Public Class InicioTests

    <Fact>
    Public Sub AbreAJanelaDaOperacaoOuMostraOMotivo()
        Fatura()
        ' The arguments are the operation, the connection string, the document id and the output
        ' file name.
        Dim oExport = Assert.IsType(Of frmExport)(Start.AbrirOperacao({"EXPORTAR", Ligacao, "1", "FT1.xml"}, Empresa(1)))
        Correr(oExport, Sub() oExport.Close())
        Assert.Equal("FT A/1", oExport.lblDoc.Text)
        Assert.Equal("FT1.xml", oExport.lblNome.Text)

        ' A missing file name, an unknown operation and a non-numeric document id each give the
        ' usage text.
        For Each aArgs As String() In {New String() {"EXPORTAR", Ligacao, "1"}, New String() {"APAGAR", Ligacao, "1", "x.xml"}, New String() {"EXPORTAR", Ligacao, "FT", "x.xml"}}
            Dim oMsg = Assert.IsType(Of frmMsg)(Start.AbrirOperacao(aArgs, Empresa(1)))
            Assert.StartsWith("Linha de comando inválida:" & vbCrLf & "LorvoLio.exe OPERACAO", oMsg.Mensagem)
        Next
        ' The folder has no PrgCIUS.txt, so reading the company data fails before any window
        ' opens.
        Dim oSemFicheiro = Assert.IsType(Of frmMsg)(Start.AbrirOperacao({"EXPORTAR", Ligacao, "1", "x.xml"}, New ClsRead(NovaPasta())))
        Assert.StartsWith("ERRO AO LER DADOS EMPRESA >", oSemFicheiro.Mensagem)
    End Sub

    <Fact>
    Public Sub AssinaturaParaNaChaveQueNaoSeDescripta()
        Fatura()
        ' With no ConfigDoc keys, each signing operation stops with a message instead of opening a
        ' window.
        For Each sOperacao As String In {"EXPORTAR_ASSINAR", "ASSINAR_XML", "ASSINAR_PDF"}
            Dim oSemChaves = Assert.IsType(Of frmMsg)(Start.AbrirOperacao({sOperacao, Ligacao, "1", "x.xml", "TESTE"}, Empresa(1)))
            Assert.Equal("Encontrado um número inválido de itens para a assinatura...", oSemChaves.Mensagem)
        Next
        ' Keys 001 and 005 are added, and the start then fails at decrypting key 001.
        Sql("INSERT INTO ConfigDoc (CodKey, InfoKey) VALUES (@p0, @p1), (@p2, @p3)", "001", "QkxBQkxB", "005", "VE9LRU4=")
        For Each sOperacao As String In {"EXPORTAR_ASSINAR", "ASSINAR_XML", "ASSINAR_PDF"}
            Dim oRecusa = Assert.IsType(Of frmMsg)(Start.AbrirOperacao({sOperacao, Ligacao, "1", "x.xml", "TESTE", "ARQBD"}, Empresa(1)))
            Assert.Equal("Falha ao descriptar a chave [001]...", oRecusa.Mensagem)
        Next
    End Sub

    <Fact>
    Public Sub LeAsChavesDoPrgCIUS()
        Dim sPasta As String = NovaPasta()
        ' Lines without a known two-digit key are skipped, a later 05 overrides an earlier one,
        ' "1234,5" reads as 1234.5, [NONE] empties key 10 and a blank key 15 means there is no
        ' PDF.
        File.WriteAllLines(Path.Combine(sPasta, "PrgCIUS.txt"),
            {"Cabeçalho", "5=x", "05=111111111", "09=7", "99=desconhecida", "05=222222222", "08=1234,5", "10=[NONE]", "15=  "})
        Dim oInfo As New ClsRead(sPasta)
        Assert.True(oInfo.ReadFile())
        Assert.Equal("222222222", oInfo.NIF)
        Assert.Equal(7, oInfo.DocID)
        Assert.Equal(1234.5D, oInfo.CSocial)
        Assert.Equal("", oInfo.eSPapID)
        Assert.False(oInfo.eSPapOK)
        ' Without key 14, CIUSLine is 1.
        Assert.Equal(1, oInfo.CIUSLine)
        Assert.Equal("", oInfo.Empresa)
        Assert.False(oInfo.FilePDFExiste)

        ' Rereading the file resets every field, so the NIF missing from this file becomes "".
        File.WriteAllLines(Path.Combine(sPasta, "PrgCIUS.txt"), {"08=1234.5", "10=ESPAP-9", "14=0"})
        Assert.True(oInfo.ReadFile())
        Assert.Equal(1234.5D, oInfo.CSocial)
        Assert.Equal("ESPAP-9", oInfo.eSPapID)
        Assert.True(oInfo.eSPapOK)
        Assert.Equal(0, oInfo.CIUSLine)
        Assert.Equal("", oInfo.NIF)

        File.Delete(Path.Combine(sPasta, "PrgCIUS.txt"))
        Assert.False(oInfo.ReadFile())
        ' A missing file makes ReadFile return False and fill Mensagem.
        Assert.StartsWith("ERRO AO LER DADOS EMPRESA >", oInfo.Mensagem)
    End Sub

    <Fact>
    Public Sub MensagemContaOTempoEFechaSozinha()
        ' A countdown of 2 seconds, after which the window closes on its own.
        Dim oMsg As New frmMsg("Aviso - ", "Documento exportado", 2)
        Dim dInicio As Date = Now
        Correr(oMsg)
        Assert.False(oMsg.Visible)
        ' The range allows for scheduling slack around the two-second countdown.
        Assert.InRange((Now - dInicio).TotalSeconds, 1.5, 10)
        Assert.Equal("Documento exportado", oMsg.lblInfo.Text)
        ' The caption is the given prefix followed by a version that starts with 1.0.
        Assert.StartsWith("Aviso - 1.0.", oMsg.Text)

        ' The first click stops the countdown, the second closes.
        Dim oParado As New frmMsg("Aviso - ", "Documento exportado", 2)
        ' The click comes during the countdown and stops it, and the 4-second limit shows that the
        ' window stays open.
        Correr(oParado, Sub() oParado.btSair.PerformClick(), 4)
        Assert.True(oParado.Visible)
        Assert.Equal("Sair", oParado.btSair.Text)
        oParado.btSair.PerformClick()
        Assert.False(oParado.Visible)
    End Sub
End Class
