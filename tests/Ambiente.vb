Imports System.Threading

''' <summary>
''' What the tests share: the connection to the SQL Server stand-in (LORVOLIO_SQL, set by
''' stubs/services.sh), the ERP rows they put in, PrgCIUS.txt in a folder of their own, and
''' windows run with their message boxes closed and counted.
''' </summary>
Friend Module Ambiente
    Friend ReadOnly Property Ligacao As String
        Get
            Return Environment.GetEnvironmentVariable("LORVOLIO_SQL")
        End Get
    End Property

    Friend Function NovoComando(sSql As String, aValores() As Object) As SqlCommand
        Dim oCmd As New SqlCommand(sSql, New SqlConnection(Ligacao))
        For i As Integer = 0 To aValores.Length - 1
            oCmd.Parameters.AddWithValue("@p" & i, If(aValores(i), DBNull.Value))
        Next
        oCmd.Connection.Open()
        Return oCmd
    End Function

    Friend Function Sql(sSql As String, ParamArray aValores() As Object) As Integer
        Using oCmd As SqlCommand = NovoComando(sSql, aValores)
            Using oCmd.Connection
                Return oCmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    Friend Function Valor(sSql As String, ParamArray aValores() As Object) As Object
        Using oCmd As SqlCommand = NovoComando(sSql, aValores)
            Using oCmd.Connection
                Return oCmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Empties the tables and puts in the reference rows: document types FT (1), NC (2), ND (3)
    ''' and GR (4, SAF-T type 3), customer 10 with a billing contact, countries, exemptions and
    ''' two products.
    ''' </summary>
    Friend Sub Limpar()
        For Each sTabela As String In {"Documento", "LinhaDocumento", "DocumentoCarga", "LocalEntrega", "TipoDocumento", "Cliente",
                                       "ClienteContacto", "Paises", "TipoIvaIsencao", "Produto", "ProdutoCliente", "ConfigDoc", "DocumentoSign"}
            Sql("DELETE FROM " & sTabela)
        Next
        Sql("INSERT INTO TipoDocumento (IdTipoDoc, SaftTipoDoc, CodTipoDoc, SerieTipoDoc, IdTipoContacto) VALUES " &
            "(1, @p0, 'FT', 'A', 1), (2, @p1, 'NC', 'A', 1), (3, @p2, 'ND', 'A', 1), (4, @p3, 'GR', 'A', 1)", 1, 4, 2, 3)
        Sql("INSERT INTO Cliente (IdEntidade, ExtIdEntidade, EmailEntidade) VALUES (10, @p0, @p1)", "C10", "geral@cliente.pt")
        Sql("INSERT INTO ClienteContacto (IdEntidade, IdTipoContacto, EmailContacto) VALUES (10, 1, @p0)", "faturas@cliente.pt")
        Sql("INSERT INTO Paises (CodPais, IsoPais) VALUES (@p0, @p1)", "PT", "PT")
        Sql("INSERT INTO TipoIvaIsencao (CodIIva, CodATIIva, DescIIva) VALUES (@p0, '', @p1), (@p2, @p3, @p4)",
            "M07", "Isento artigo 9.º do CIVA", "X99", "M40", "Não sujeito")
        Sql("INSERT INTO Produto (IdProduto, RefProduto, DescProduto, CodBarraProduto, UnidProduto) VALUES " &
            "(100, @p0, @p1, '', 'UN'), (101, @p2, @p3, '', 'KG')", "REF100", "Cola", "REF101", "Parafuso")
    End Sub

    ''' <summary>
    ''' A document of customer 10 numbered "&lt;sigla&gt; A/&lt;id&gt;": 23% on 100.00 and 0% on
    ''' 50.00 (exemption M07), total 173.00, with observations, an order reference and an ATCUD.
    ''' </summary>
    Friend Sub Documento(iId As Integer, iTipoDoc As Integer, sSigla As String)
        Sql("INSERT INTO Documento (IdDocumento, IdTipoDoc, IdEntidade, NumDocumento, TxtNumDocumento, SAFT_TxtNo, SAFT_Assinatura, " &
            "ATCUD, Facturado, DataEmiDocumento, DataVencDocumento, DataDescarga, RefExtDocumento, ObsDoc, DescPagDocumento, " &
            "NomeCliente, MoradaCliente, LocalidadeCliente, CPostalCliente, NContribuinteCliente, CodPaisDocumento, LocalDescarga, " &
            "TipoDestDocumento, CodIIvaDocumento, TotDoc, TotIva, Iva1, IncIva1, ValIva1, Iva2, IncIva2, ValIva2, " &
            "Iva3, IncIva3, ValIva3, Iva4, IncIva4, ValIva4) VALUES (@p0, @p1, 10, @p0, @p2, @p2, @p3, @p4, 0, @p5, @p6, @p7, @p8, " &
            "@p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, 1, @p18, 173.00, 23.00, 23, 100.00, 23.00, 0, 50.00, 0, " &
            "-1, 0, 0, -1, 0, 0)",
            iId, iTipoDoc, sSigla & " A/" & iId, "0123456789abcdefghijKLMNOPQRSTvwxyz01234", "JFX7-" & iId,
            "2024-03-05", "2024-04-04", "2024-03-06", "ENC-77", "Obs um" & vbCrLf & "Obs dois", "Pronto pagamento",
            "Cliente & Filhos, Lda", "Rua do Cliente 5", "Lisboa", "1000-001", "501 234.567", "PT", "Cais 3", "M07")
    End Sub

    ''' <summary>
    ''' A product line (product 0 makes it a text line) of the document.
    ''' </summary>
    Friend Sub Linha(iDoc As Integer, iNum As Integer, iProduto As Integer, sTexto As String, Optional dQuant As Decimal = 0,
                     Optional dLiquido As Decimal = 0, Optional dIva As Decimal = 23, Optional sIsencao As String = "",
                     Optional iOrigem As Integer = 0)
        Sql("INSERT INTO LinhaDocumento (IdDocumento, NumLinhaDoc, IdProduto, RefProduto, DesProduto, QuantLinhaDoc, UnidLinhaDoc, " &
            "PvpLinhaDoc, LiquidoLinhaDoc, IvaLinhaDoc, CodIIvaLinhaDoc, IdLote, IdDocOrigem) VALUES " &
            "(@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, 0, @p11)",
            iDoc, iNum, iProduto, "REF" & iProduto, sTexto, dQuant, If(iProduto = 100, "UN", "KG"), 1.5D, dLiquido, dIva, sIsencao, iOrigem)
    End Sub

    ''' <summary>
    ''' The invoice that the export tests use: document 1, lines "Cola branca" (2 x 50.00 at 23%),
    ''' text "Lote 7" and "Parafuso" (10 x 5.00 exempt), delivered to a place that matches
    ''' LocalEntrega.
    ''' </summary>
    Friend Sub Fatura()
        Limpar()
        Documento(1, 1, "FT")
        Linha(1, 1, 100, "Cola branca", 2, 100)
        Linha(1, 2, 0, "Lote 7")
        Linha(1, 3, 101, "Parafuso", 10, 50, 0, "M07")
        Sql("INSERT INTO DocumentoCarga (IdDocumento, Tipo, Morada, Localidade, CPostal, Pais) VALUES (1, 1, @p0, @p1, @p2, @p3)",
            "Rua da Carga 1", "Porto", "40000000", "PT")
        Sql("INSERT INTO LocalEntrega (IdEntrega, IdEntidade, TipoEntEntrega, ActivoEntrega, NomeEntrega, EANEntrega, CPostalEntrega) " &
            "VALUES (5, 10, 1, 1, @p0, @p1, @p2)", "Armazém Norte", "5600000000001", "4000")
    End Sub

    ''' <summary>
    ''' A ClsDocExp on its own open connection, with the document loaded as frmExport loads it.
    ''' </summary>
    Friend Function Carregar(oInfo As ClsRead, iDoc As Integer) As ClsDocExp
        Dim oConn As New SqlConnection(Ligacao)
        oConn.Open()
        Dim oExp As New ClsDocExp(oConn, oInfo)
        Assert.True(oExp.GetInfoDocumento(iDoc), oExp.Mensagem)
        Return oExp
    End Function

    ''' <summary>
    ''' Writes PrgCIUS.txt into a new folder and reads it as the start does.
    ''' </summary>
    Friend Function Empresa(iDocID As Integer, ParamArray aLinhas() As String) As ClsRead
        Dim sPasta As String = NovaPasta()
        File.WriteAllLines(Path.Combine(sPasta, "PrgCIUS.txt"),
            {"01=Empresa Teste, SA", "02=Rua Principal 1", "03=Braga", "04=4700-001", "05=509999999", "06=Braga", "07=C.R.C. 123",
             "08=50000,00", "09=" & iDocID, "11=PT", "12=253000000", "13=geral@empresa.pt"}.Concat(aLinhas))
        Dim oInfo As New ClsRead(sPasta)
        Assert.True(oInfo.ReadFile(), oInfo.Mensagem)
        Return oInfo
    End Function

    Friend Function NovaPasta() As String
        Dim sPasta As String = Path.Combine(Path.GetTempPath(), "lorvolio-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sPasta)
        Return sPasta
    End Function

    Friend Function Ler(sFicheiro As String) As (Doc As XmlDocument, Ns As XmlNamespaceManager)
        Dim oDoc As New XmlDocument()
        oDoc.Load(sFicheiro)
        Return (oDoc, Espacos(oDoc))
    End Function

    ''' <summary>
    ''' The XML text that LoadDocumentoFT builds for document 1.
    ''' </summary>
    Friend Function XmlDaFatura(oInfo As ClsRead) As (Doc As XmlDocument, Ns As XmlNamespaceManager)
        Dim oExp As ClsDocExp = Carregar(oInfo, 1)
        Assert.True(oExp.LoadDocumentoFT(New InvoiceType), oExp.Mensagem)
        Dim oDoc As New XmlDocument()
        oDoc.LoadXml(oExp.DadosXML)
        Return (oDoc, Espacos(oDoc))
    End Function

    Friend Function Espacos(oDoc As XmlDocument) As XmlNamespaceManager
        Dim oNs As New XmlNamespaceManager(oDoc.NameTable)
        oNs.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        oNs.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        Return oNs
    End Function

    ''' <summary>
    ''' Shows the window, runs acao and pumps its messages until it closes or the time runs out.
    ''' Every other window that opens meanwhile (the MsgBox dialogs) is closed, and its title kept.
    ''' </summary>
    Friend Function Correr(oForm As Form, Optional acao As Action = Nothing, Optional iSegundos As Integer = 15) As List(Of String)
        Dim aDialogos As New List(Of String)
        Dim dFim As Date = Now.AddSeconds(iSegundos)
        Using oTimer As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler oTimer.Tick,
                Sub()
                    For Each oOutra As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot oForm).ToList()
                        aDialogos.Add(oOutra.Text)
                        oOutra.Close()
                    Next
                End Sub
            oTimer.Start()
            oForm.Show()
            If acao IsNot Nothing Then acao()
            While oForm.Visible AndAlso Now < dFim
                Application.DoEvents()
                Thread.Sleep(20)
            End While
        End Using
        Return aDialogos
    End Function
End Module
