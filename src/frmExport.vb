' Exports one stored document to an XML file and, when signing is offered and checked, signs that
' file and records the signature. The constructor keeps the connection string, document info and
' signing settings. Load opens the SQL connection, asks ClsDocExp for the document header, and
' enables the file and export buttons when the type is "FT" or "NC". bt_File changes the target
' path held in lblNome. bt_Export runs ExportarDocumento, which loads the XML text, saves it and
' may call AssinarDocumentoXML, and it closes the form only when that returns True.
Imports System.Xml
Imports System.IO
Imports Newtonsoft.Json
Imports System.Data.SqlClient

Public Class frmExport
    Private m_dados As InvoiceType
    Private m_Server As String
    Private m_DataBase As String
    Private m_User As String
    Private m_Senha As String
    ''' <summary>
    ''' Opened in Load and handed to ClsDocExp; bConn records whether Open succeeded.
    ''' </summary>
    Private AdoCn As SqlConnection
    Private m_DocID As Integer
    Private m_ConnectString As String
    Private bConn As Boolean
    ''' <summary>
    ''' True once a target path is set, either the default at Load or a path chosen in the save
    ''' dialog; bt_File_Click copies it into bt_Export.Enabled.
    ''' </summary>
    Private bFile As Boolean
    Private m_ObjD As ClsDocExp
    Private m_Invoice As UBL_Invoice
    Private m_Info As ClsRead
    Private m_ObjSign As ClsReadData
    Private m_FileExport As String
    Private m_FileSigned As String
    Private m_SignXML As Boolean
    Private m_AmbienteTeste As Boolean
    ''' <summary>
    ''' sConn is opened on Load. sFileOrigem is the default export path; the file written is the signing input.
    ''' sFileSigned is the signing output. The sign option is offered only when bSignXML is True.
    ''' </summary>
    Public Sub New(ByVal sConn As String, InfoDoc As ClsRead, ObjSig As ClsReadData, sFileOrigem As String, sFileSigned As String, bSignXML As Boolean, bTeste As Boolean)

        MyBase.New()

        'Chamada obrigatória pelo Windows Form Designer
        Me.InitializeComponent()

        m_ConnectString = sConn
        m_DocID = InfoDoc.DocID

        m_Info = InfoDoc

        'Adicionar qualquer inicialização após a chamada InitializeComponent().
        Dim csb As SqlConnectionStringBuilder = New SqlConnectionStringBuilder(sConn)

        ' The builder's indexer accepts keyword synonyms, so these names map onto its standard
        ' keys such as Data Source and Password.
        m_Server = csb("SERVER").ToString
        m_DataBase = csb("DATABASE").ToString
        m_User = csb("USER").ToString
        m_Senha = csb("PWD").ToString
        m_ObjSign = ObjSig

        m_FileExport = sFileOrigem
        m_FileSigned = sFileSigned
        m_SignXML = bSignXML

        m_AmbienteTeste = bTeste
    End Sub

    Private Sub frmExport_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If m_SignXML Then
            Me.Text = "Exportar/Assinar Documento XML CIUS 2.1.1 - "
            Me.chkSign.Checked = True
            Me.chkSign.Text = "Assinar XML: " & m_FileSigned
        Else
            Me.Text = "Exportar Documento XML CIUS 2.1.1 - "
            Me.Pan_XML.Visible = False
            Me.chkSign.Checked = False
            ' Without signing, InfoTxt grows down to the hidden panel's bottom edge: with panel
            ' top 200, panel height 60 and InfoTxt top 100, the new height is 200 + 60 - 100 =
            ' 160.
            Me.InfoTxt.Height = Me.Pan_XML.Top + Me.Pan_XML.Height - Me.InfoTxt.Top
        End If
        ' Appends Major.Minor.Build of the application version to the title set above.
        With My.Application.Info.Version
            Me.Text &= .Major & "." & .Minor & "." & .Build
        End With

        ' A failed open is shown in red on lblInfo, and bConn = False skips the whole loading
        ' block below.
        Try
            AdoCn = New SqlConnection(m_ConnectString)
            AdoCn.Open()
            Me.bConn = True
        Catch err As SqlException
            lblInfo.BackColor = Color.Red
            Me.lblInfo.Text = err.Message
            Me.bConn = False
        Catch ex As Exception
            lblInfo.BackColor = Color.Red
            Me.lblInfo.Text = ex.Message
            Me.bConn = False
        End Try

        ' Both buttons start disabled and are enabled only at the end of the successful path
        ' below, so a failed lookup or an unsupported type leaves the form unable to export.
        Me.bt_File.Enabled = False
        Me.lblNome.Text = "..."
        Me.bFile = False
        Me.bt_Export.Enabled = False

        m_ObjD = New ClsDocExp(AdoCn, m_Info)

        'Carregar os objectos
        If Me.bConn Then 'Carregar os objectos
            If m_ObjD.GetInfoDocumento(m_DocID) Then
                lblDoc.Text = m_ObjD.NumeroTxt
                ' Only "FT" and "NC" pass this check; ExportarDocumento relies on it and treats
                ' every type other than "FT" as "NC".
                If m_ObjD.Tipo <> "FT" And m_ObjD.Tipo <> "NC" Then
                    lblInfo.BackColor = Color.Red
                    Me.lblInfo.Text = m_ObjD.Tipo & ": tipo de exportação não disponível..."
                    Return
                End If

                ' PutText replaces the log, so InfoTxt starts with either the PDF note or nothing.
                If m_Info.FilePDFExiste Then
                    PutText("Com a inclusão do ficheiro:" & m_Info.FilePDF)
                Else
                    PutText("")
                End If

                ' lblNome holds the path that ExportarDocumento saves to and that signing then
                ' reads.
                Me.lblNome.Text = m_FileExport
                If m_SignXML Then
                    Me.lblInfo.Text = "Exportar e assinar o documento para XML..."
                Else
                    Me.lblInfo.Text = "Exportar documento para XML..."
                End If

                Me.lblInfo.BackColor = Me.BackColor
                Me.bt_File.Enabled = True
                Me.bt_Export.Enabled = True
                Me.bFile = True
            Else
                Me.lblInfo.BackColor = Color.Red
                Me.lblInfo.Text = m_ObjD.Mensagem
            End If
        End If


    End Sub

    Private Sub bt_Close_Click(sender As Object, e As EventArgs) Handles bt_Close.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Appends a line to the InfoTxt log and mirrors it on lblInfo; the Refresh calls repaint at
    ''' once because export and signing run on the UI thread without yielding.
    ''' </summary>
    Private Sub addText(s As String)
        Me.lblInfo.Text = s
        Me.InfoTxt.Text = Me.InfoTxt.Text & vbCrLf & s
        Me.InfoTxt.Refresh()
        Me.lblInfo.Refresh()
    End Sub
    ''' <summary>
    ''' Replaces the log with a single line, unlike addText, which appends.
    ''' </summary>
    Private Sub PutText(s As String)
        Me.InfoTxt.Text = s
        Me.lblInfo.Text = s
        Me.InfoTxt.Refresh()
        Me.lblInfo.Refresh()
    End Sub

    ''' <summary>
    ''' The dialog always starts at m_FileExport rather than the last chosen path. Cancelling clears
    ''' bFile and disables export, although lblNome keeps its previous text.
    ''' </summary>
    Private Sub bt_File_Click(sender As Object, e As EventArgs) Handles bt_File.Click
        With Me.oSave
            .Filter = "Ficheiros XML(*.xml)|*.xml"
            .FileName = m_FileExport
            If .ShowDialog() = DialogResult.OK Then
                lblNome.Text = .FileName
                Me.bFile = True
                If Me.m_SignXML Then
                    Me.lblInfo.Text = "Click em [Exportar] para criar e assinar o documento XML..."
                Else
                    Me.lblInfo.Text = "Click em [Exportar] para criar o documento XML..."
                End If
            Else
                Me.lblInfo.Text = "Selecionar nome e local para arquivar o documento XML..."
                Me.bFile = False
            End If
        End With
        Me.bt_Export.Enabled = bFile
    End Sub

    ''' <summary>
    ''' Returns True only when the file was saved and, if signing was requested, signing also
    ''' succeeded. The FT and NC branches differ only in the loader: LoadDocumentoFT fills oInvoice
    ''' and LoadDocumentoNC takes no argument. Both leave the XML text in DadosXML.
    ''' </summary>
    Private Function ExportarDocumento() As Boolean

        Dim oInvoice As New InvoiceType
        Dim xmlDOC As XmlDocument

        Dim bRes As Boolean = False

        Me.bt_Export.Enabled = False
        Me.PutText("Exportação em curso...")

        If m_ObjD.Tipo = "FT" Then
            If m_ObjD.LoadDocumentoFT(oInvoice) Then
                'Memória
                xmlDOC = New XmlDocument
                Dim strReader As TextReader
                ' The text is parsed into an XmlDocument before saving, so malformed XML is
                ' reported here and no file is written.
                strReader = New StringReader(m_ObjD.DadosXML)
                Try
                    xmlDOC.Load(strReader)
                    bRes = True
                Catch err As Exception
                    addText(m_ObjD.Mensagem)
                    MsgBox(err.Message, vbCritical, "Carregar dados XML")
                    bRes = False
                End Try

                If bRes Then
                    Try
                        xmlDOC.Save(Me.lblNome.Text)
                        addText("Exportação XML:")
                        addText("  > " & Me.lblNome.Text)
                        addText("Concluída com sucesso")

                        ' Signing runs only when it was offered at construction and the box is
                        ' still checked; otherwise a plain success message ends the export.
                        If Not m_SignXML Or Not chkSign.Checked Then
                            MsgBox("Operação executada com sucesso", vbInformation, "Exportar dados XML")
                            bRes = True
                        Else
                            ' The export result becomes the signing result, so a signing failure
                            ' returns False and keeps the form open even though the XML file is
                            ' already saved.
                            bRes = AssinarDocumentoXML()
                        End If
                    Catch err As Exception
                        MsgBox(err.Message, vbCritical, "Exportar dados XML")
                        Me.lblInfo.Text = err.Message
                        bRes = False
                    End Try
                End If

            Else
                addText(m_ObjD.Mensagem)
                MsgBox(m_ObjD.Mensagem, vbCritical, "Carregar dados XML")
            End If
        Else
            If m_ObjD.LoadDocumentoNC() Then
                'Memória
                xmlDOC = New XmlDocument
                Dim strReader As TextReader
                strReader = New StringReader(m_ObjD.DadosXML)
                Try
                    xmlDOC.Load(strReader)
                    bRes = True
                Catch err As Exception
                    addText(m_ObjD.Mensagem)
                    MsgBox(err.Message, vbCritical, "Carregar dados XML")
                    bRes = False
                End Try

                If bRes Then
                    Try
                        xmlDOC.Save(Me.lblNome.Text)
                        addText("Exportação XML:")
                        addText("  > " & Me.lblNome.Text)
                        addText("Concluída com sucesso")

                        If Not m_SignXML Or Not chkSign.Checked Then
                            MsgBox("Operação executada com sucesso", vbInformation, "Exportar dados XML")
                            bRes = True
                        Else
                            bRes = AssinarDocumentoXML()
                        End If
                    Catch err As Exception
                        MsgBox(err.Message, vbCritical, "Exportar dados XML")
                        Me.lblInfo.Text = err.Message
                        bRes = False
                    End Try
                End If
            Else
                addText(m_ObjD.Mensagem)
                MsgBox(m_ObjD.Mensagem, vbCritical, "Carregar dados XML")
            End If
        End If

        ExportarDocumento = bRes

    End Function
    ''' <summary>
    ''' Signing and registration must both succeed. sError holds whichever failure came first: the
    ''' manager's Mensagem, an exception message with its stack trace, or RegistarAssinaturaXML's
    ''' Mensagem. That text is written to the log, and a generic message box is shown.
    ''' </summary>
    Private Function AssinarDocumentoXML() As Boolean

        Dim bRes As Boolean = False
        Dim sError As String = ""
        Try
            Dim xmlManager As SignXMLSS.Xml.XmlManager = Nothing

            addText("Assinar documento XML:")
            addText("  >" & m_FileSigned)
            ' Reads the exported file (lblNome) and writes m_FileSigned, using the credentials and
            ' certificate from the ObjSig passed to the constructor.
            xmlManager = New SignXMLSS.Xml.XmlManager(m_AmbienteTeste, m_ObjSign.AuthorizerID, m_ObjSign.AuthorizerSecret, m_ObjSign.Token, m_ObjSign.Certificado, m_ObjSign.certAlias, Me.lblNome.Text, m_FileSigned)

            ' Sign reports failure by returning False rather than throwing, so the reason is read
            ' from Mensagem.
            If xmlManager.Sign Then
                bRes = True
            Else
                sError = xmlManager.Mensagem
            End If

        Catch ex As Exception
            sError = ex.Message & vbCrLf & ex.StackTrace
            bRes = False
        End Try

        If bRes Then
            'Registar assinatura XML
            If Not m_ObjSign.RegistarAssinaturaXML(m_FileSigned) Then
                sError = m_ObjSign.Mensagem
                bRes = False
            End If
        End If

        If bRes Then
            addText("Documento assinado com sucesso...")
            MsgBox("Processo de Exportação e assinatura concluído com sucesso...", MsgBoxStyle.Information, Me.Text)
        Else
            addText(sError)
            MsgBox("Falha na assinatura do documento...", MsgBoxStyle.Critical, Me.Text)
        End If
        AssinarDocumentoXML = bRes

    End Function

    Private Sub bt_Export_Click(sender As Object, e As EventArgs) Handles bt_Export.Click

        ' On failure the form stays open so the messages in InfoTxt remain visible.
        If ExportarDocumento() Then Me.Close()

    End Sub
End Class
