''' <summary>
''' The program's start. The ERP writes PrgCIUS.txt into the program's folder and runs
''' LorvoLio.exe OPERACAO "ligação" TABELA FICHEIRO [DESTINO] [TESTE] [ARQBD].
''' </summary>
Module Start
    Private Const USO As String = "LorvoLio.exe OPERACAO ""ligação"" TABELA FICHEIRO [DESTINO] [TESTE] [ARQBD]" & vbCrLf &
                                  "OPERACAO: EXPORTAR, EXPORTAR_ASSINAR, ASSINAR_PDF ou ASSINAR_XML"
    ''' <summary>
    ''' Seconds that frmSignPDF waits before it closes itself after a failure.
    ''' </summary>
    Private Const ESPERA_PDF As Integer = 5

    Public Sub Main(args() As String)
        Application.EnableVisualStyles()
        Application.Run(AbrirOperacao(args, New ClsRead()))
    End Sub

    ''' <summary>
    ''' Returns the window of the operation, or frmMsg with the reason it cannot go on. After
    ''' FICHEIRO, the words TESTE and ARQBD set test mode and archiving in the database, and any
    ''' other argument is DESTINO, which defaults to FICHEIRO. Every signing operation first passes
    ''' GetDataToSign and Ativa.
    ''' </summary>
    Friend Function AbrirOperacao(args() As String, oInfo As ClsRead) As Form
        If Not oInfo.ReadFile() Then Return New frmMsg(oInfo.Mensagem)

        Dim aOperacoes() As String = {"EXPORTAR", "EXPORTAR_ASSINAR", "ASSINAR_PDF", "ASSINAR_XML"}
        If args.Length < 4 OrElse Array.IndexOf(aOperacoes, args(0).ToUpper) < 0 OrElse Not IsNumeric(args(2)) Then
            Return New frmMsg("Linha de comando inválida:" & vbCrLf & USO)
        End If

        Dim sOperacao As String = args(0).ToUpper
        Dim sLigacao As String = args(1)
        Dim sFicheiro As String = args(3)
        Dim sDestino As String = sFicheiro
        Dim bTeste As Boolean = False
        Dim bArqBD As Boolean = False
        For i As Integer = 4 To args.Length - 1
            Select Case args(i).ToUpper
                Case "TESTE"
                    bTeste = True
                Case "ARQBD"
                    bArqBD = True
                Case Else
                    sDestino = args(i)
            End Select
        Next

        Dim oDados As New ClsReadData(sLigacao, oInfo.NIF, bTeste, bArqBD)
        oDados.DocID = oInfo.DocID
        oDados.Tabela = CInt(args(2))

        If sOperacao = "EXPORTAR" Then
            Return New frmExport(sLigacao, oInfo, oDados, sFicheiro, sDestino, False, bTeste)
        End If

        If Not oDados.GetDataToSign() Then Return New frmMsg(oDados.Mensagem)
        If Not oDados.Ativa Then Return New frmMsg("A assinatura de documentos não está ativa...")

        Select Case sOperacao
            Case "EXPORTAR_ASSINAR"
                Return New frmExport(sLigacao, oInfo, oDados, sFicheiro, sDestino, True, bTeste)
            Case "ASSINAR_XML"
                Return New frmSignXML("Assinar Documento XML", oDados, bTeste, sFicheiro, sDestino)
            Case Else
                Dim sPDF As String = oDados.OutPDFFile(sFicheiro)
                Dim oForm As New frmSignPDF("Assinar Documento PDF", oDados, bTeste, sFicheiro, sPDF, ESPERA_PDF)
                AddHandler oForm.FormClosed,
                    Sub()
                        If oForm.DialogResult = DialogResult.OK AndAlso Not oDados.RegistarAssinaturaPDF(sPDF) Then
                            Call New frmMsg(oDados.Mensagem).ShowDialog()
                        End If
                    End Sub
                Return oForm
        End Select
    End Function
End Module
