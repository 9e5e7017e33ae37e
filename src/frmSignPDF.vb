' Signs a PDF through ClsDocSign and reports the outcome as the dialog result. Loading the form
' only sets the title and starts MyTimer, so the signing runs on the first tick, after Load has
' returned. Success closes with OK. Failure goes to MostrarErro, which shows the message and
' exposes it through Mensagem. When a positive wait time was given, MostrarErro also starts a
' TimerBT countdown that closes the form with Abort.
Imports System.Windows.Forms
Imports SignXMLSS.Xml

Public Class frmSignPDF

    Private m_ObjDados As ClsReadData
    Private m_FilePDF As String
    Private m_NewFilePDF As String
    Private m_AmbienteTestes As Boolean
    Private m_Titulo As String
    Private m_WaitTime As Integer
    Private m_bWait As Boolean
    Private m_Mensagem As String
    Private m_ObjSign As ClsDocSign

    Public ReadOnly Property Mensagem
        Get
            Return m_Mensagem
        End Get
    End Property

    Public Sub New(AppTitle As String, ByVal objEmpInfo As ClsReadData, ByVal bTeste As Boolean, ByVal sNomeFile As String, ByVal sDestFile As String, ByVal iWaitTime As Integer)

        ' Esta chamada é necessária para o designer.
        InitializeComponent()

        ' Adicione quaisquer inicializações depois da chamada InitializeComponent().
        m_AmbienteTestes = bTeste
        m_ObjDados = objEmpInfo
        m_FilePDF = sNomeFile
        m_Titulo = AppTitle
        m_NewFilePDF = sDestFile
        lblInfo.Text = "Assinatura do documento (PDF):" & vbNewLine & sNomeFile & vbLf & "Aguarde um momento por favor..."

        ' Only a positive wait enables the countdown. With zero or a negative value, the error
        ' stays on screen until the user closes the form.
        m_bWait = iWaitTime > 0
        m_WaitTime = iWaitTime
        m_ObjSign = New ClsDocSign(objEmpInfo, bTeste)
        TimerBT.Enabled = False
    End Sub

    Private Sub FrmSignDoc_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = m_Titulo
        MyTimer.Enabled = True
    End Sub

    Private Sub MyTimer_Tick(sender As Object, e As EventArgs) Handles MyTimer.Tick
        ' Disabled before signing so that a recurring tick cannot start a second signing attempt.
        MyTimer.Enabled = False
        If m_ObjSign.AssinarDocumentoPDF(m_FilePDF) Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
            Return
        Else
            MostrarErro(m_ObjSign.Mensagem)
        End If
    End Sub

    Private Sub MostrarErro(MyMsg As String)
        m_Mensagem = MyMsg
        lblMsg.Text = MyMsg
        lblInfo.Visible = False
        lblMsg.Visible = True
        BtClose.Visible = True
        ' With a wait of 5, the button reads Terminar(5), and five TimerBT ticks bring it to 0 and
        ' close the form.
        If m_bWait Then
            BtClose.Text = "Terminar(" & m_WaitTime.ToString("0") & ")"
            TimerBT.Enabled = True
        End If
    End Sub

    Private Sub BtClose_Click(sender As Object, e As EventArgs) Handles BtClose.Click
        ' A click during the countdown only stops it and relabels the button. A later click closes
        ' the form with Cancel.
        If m_bWait Then
            m_bWait = False
            BtClose.Text = "Fechar"
            TimerBT.Enabled = False
            Return
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub TimerBT_Tick(sender As Object, e As EventArgs) Handles TimerBT.Tick
        m_WaitTime -= 1
        BtClose.Text = "Terminar(" & m_WaitTime.ToString("0") & ")"
        If m_WaitTime <= 0 Then
            Me.DialogResult = System.Windows.Forms.DialogResult.Abort
            Me.Close()
        End If
    End Sub

End Class
