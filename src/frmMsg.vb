''' <summary>
''' A message dialog that shows a text in a label and, given a positive wait time, counts down on
''' its button caption once per timer tick, closing itself when the count reaches zero. On load, the
''' title gets the application's major.minor.build version appended. During a countdown, one button
''' press stops the timer and keeps the dialog open, and a second press closes it.
''' </summary>
Public Class frmMsg
    Private m_Mensagem As String
    Private m_WaitTime As Integer
    Private m_Titulo As String
    ''' <summary>
    ''' Only the constructors set this flag, so a wait time given later through WaitTime leaves it
    ''' False.
    ''' </summary>
    Private m_bWait As Boolean
    Public Sub New(Mensagem As String)
        Me.InitializeComponent()
        m_Mensagem = Mensagem
        m_WaitTime = 0
        m_Titulo = "Exportar Documento CIUS 2.0.0 - "
        m_bWait = False
    End Sub

    Public Sub New(sTitulo As String, Mensagem As String, iWaitTime As Integer)
        Me.InitializeComponent()
        m_Mensagem = Mensagem
        m_WaitTime = iWaitTime
        m_Titulo = sTitulo
        m_bWait = iWaitTime > 0
    End Sub

    Public Property Mensagem As String
        Get
            Return m_Mensagem
        End Get
        Set(value As String)
            m_Mensagem = value
        End Set
    End Property

    Public Property Titulo As String
        Get
            Return m_Titulo
        End Get
        Set(value As String)
            m_Titulo = value
        End Set
    End Property

    Public Property WaitTime As Integer
        Get
            Return m_WaitTime
        End Get
        Set(value As Integer)
            m_WaitTime = value
        End Set
    End Property

    Private Sub BtSair_Click(sender As Object, e As EventArgs) Handles btSair.Click
        ' Clearing m_bWait here makes the next press take the Close branch.
        If m_bWait And m_WaitTime > 0 Then
            Me.Timer1.Enabled = False
            m_bWait = False
            Me.btSair.Text = "Sair"
        Else

            Me.Close()
        End If
    End Sub

    Private Sub frmMsg_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Text = m_Titulo
        With My.Application.Info.Version
            Me.Text = Me.Text & .Major & "." & .Minor & "." & .Build
        End With

        If m_WaitTime > 0 Then
            Me.Timer1.Enabled = True
            Me.btSair.Text = "Terminar(" & m_WaitTime.ToString("0") & ")"

        Else
            Me.Timer1.Enabled = False
            Me.btSair.Text = "Sair"
        End If

        Me.lblInfo.Text = m_Mensagem
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' For example, a wait time of 3 shows Terminar(3) on load, then 2, 1 and 0, and the form
        ' closes on the third tick.
        m_WaitTime -= 1
        Me.btSair.Text = "Terminar(" & m_WaitTime.ToString("0") & ")"

        If m_WaitTime <= 0 Then
            Me.Close()
        End If
    End Sub
End Class
