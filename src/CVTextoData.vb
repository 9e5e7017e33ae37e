Imports System.Globalization

Namespace Cyraren
    ''' <summary>
    ''' Conversion of the database's date text.
    ''' </summary>
    Public Module ConversaoDados
        ''' <summary>
        ''' Turns the date text "yyyy-mm-dd" into a Date: "2024-03-05" gives 5 March 2024. Other text
        ''' throws FormatException.
        ''' </summary>
        Public Function CVTextoData(sTexto As String) As Date
            Return Date.ParseExact(sTexto.Trim, "yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function
    End Module
End Namespace
