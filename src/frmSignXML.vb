' Signs an XML file with XmlManager, then registers the signed destination file through
' ClsReadData. The work runs on the first MyTimer tick, after Load has returned. When signing and
' registration both succeed, the form closes. Otherwise TextBox1 shows the message, and BtClose
' lets the user dismiss the form.
Imports System.Windows.Forms
Imports SignXMLSS.Xml
Imports System.Xml
Public Class frmSignXML

    Private m_ObjDados As ClsReadData
    Private m_FileXML As String
    Private m_NewFileXML As String
    Private m_AmbienteTestes As Boolean
    Private m_Titulo As String

    Public Sub New(ByVal AppTitle As String, ByVal objEmpInfo As ClsReadData, ByVal bTeste As Boolean, ByVal sNomeFile As String, ByVal sDestFile As String)

        ' Esta chamada é necessária para o designer.
        InitializeComponent()

        ' Adicione quaisquer inicializações depois da chamada InitializeComponent().
        m_AmbienteTestes = bTeste
        m_ObjDados = objEmpInfo
        m_FileXML = sNomeFile
        m_Titulo = AppTitle
        m_NewFileXML = sDestFile
        lblInfo.Text = "Assinatura do documento (XML):" & vbNewLine & sNomeFile & vbLf & "Aguarde um momento por favor..."
    End Sub

    Private Sub FrmSignDoc_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = m_Titulo
        MyTimer.Enabled = True
    End Sub

    Private Sub MyTimer_Tick(sender As Object, e As EventArgs) Handles MyTimer.Tick
        Dim bOk As Boolean = False, sMsg As String = ""
        Dim objXmlMgr As XmlManager
        ' Stopping the timer first keeps this to a single signing attempt.
        MyTimer.Enabled = False
        Try
            With m_ObjDados
                objXmlMgr = New XmlManager(m_AmbienteTestes, .AuthorizerID, .AuthorizerSecret, .Token, .Certificado, .certAlias, m_FileXML, m_NewFileXML)
                If objXmlMgr.Sign Then
                    bOk = True
                Else
                    sMsg = objXmlMgr.Mensagem
                End If
            End With
        Catch ex As Exception
            ' An exception from creating the manager or from Sign takes the same failure path as
            ' Sign returning False, but it also shows the stack trace.
            sMsg = ex.Message & vbNewLine & ex.StackTrace
            bOk = False
        End Try
        If bOk Then
            ' Registration happens only after a successful signature and uses the destination
            ' path, not the source file.
            If m_ObjDados.RegistarAssinaturaXML(m_NewFileXML) Then
                Me.Close()
            Else
                ' A registration failure is shown in the same way as a signing failure, using the
                ' data object's own message.
                lblInfo.Visible = False
                TextBox1.Text = m_ObjDados.Mensagem
                TextBox1.Visible = True
                BtClose.Visible = True
            End If
        Else
            lblInfo.Visible = False
            TextBox1.Text = sMsg
            TextBox1.Visible = True
            BtClose.Visible = True
        End If
    End Sub

    Private Sub BtClose_Click(sender As Object, e As EventArgs) Handles BtClose.Click
        Me.Close()
    End Sub

    Private Sub lblInfo_Click(sender As Object, e As EventArgs) Handles lblInfo.Click

    End Sub

End Class
