' Stand-in for cls2004Criptar, the decryption of the ConfigDoc settings. The real one hides the
' program's own settings from a reader, so there is no decoder here: every call refuses.
Public Class cls2004Criptar
    Private m_Valido As Boolean
    Private m_Texto As String = ""

    Public ReadOnly Property Valido() As Boolean
        Get
            Return m_Valido
        End Get
    End Property
    Public ReadOnly Property Texto() As String
        Get
            Return m_Texto
        End Get
    End Property

    ''' <summary>
    ''' Always refuses: Valido False and Texto "".
    ''' </summary>
    Public Sub DoDescrypta(sTexto As String, sChave As String)
        m_Valido = False
        m_Texto = ""
    End Sub
End Class
