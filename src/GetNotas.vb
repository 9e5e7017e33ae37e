''' <summary>
''' Splits a free-text note into name, address, city and postal code, taken from its first four
''' lines in that order. Processa normalises line breaks to CR before splitting and always returns
''' True.
''' </summary>
Public Class GetNotas
    Private m_Notas As String
    Private m_Nome As String
    Private m_Morada As String
    Private m_City As String
    Private m_CPostal As String

    Public Sub New()

    End Sub

    Public ReadOnly Property Nome() As String
        Get
            Return m_Nome
        End Get
    End Property
    Public ReadOnly Property Morada() As String
        Get
            Return m_Morada
        End Get
    End Property
    Public ReadOnly Property City() As String
        Get
            Return m_City
        End Get
    End Property
    Public ReadOnly Property CPostal() As String
        Get
            Return m_CPostal
        End Get
    End Property


    Public Function Processa(sNotas As String) As Boolean
        Dim aTemp() As String

        m_Notas = sNotas.Replace(vbCrLf, vbCr)
        m_Morada = ""
        m_Nome = ""
        m_City = ""
        m_CPostal = ""

        m_Notas = m_Notas.Replace(vbLf, vbCr)
        aTemp = m_Notas.Split(vbCr)
        ' With fewer than four lines the index error is swallowed: fields assigned before it keep
        ' their text and the rest stay empty.
        Try
            m_Nome = aTemp(0)
            m_Morada = aTemp(1)
            m_City = aTemp(2)
            m_CPostal = aTemp(3)
            ' The city is removed from the postal line, then the spaces are removed, so "1000-001
            ' Lisboa" with city Lisboa gives 1000-001.
            If m_City <> "" Then m_CPostal = m_CPostal.Replace(m_City, "")
            m_CPostal = m_CPostal.Replace(" ", "")
        Catch ex As Exception

        End Try


        Return True
    End Function
End Class
