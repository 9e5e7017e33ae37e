Imports System.Text.RegularExpressions

''' <summary>
''' Rewrites the T-SQL that the program sends, and the DDL types of db/schema.sql, into
''' PostgreSQL. LEN, GETDATE and + between strings are functions created in PostgreSQL instead.
''' </summary>
Module TSql
    Private Const OPCOES As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private ReadOnly m_Regras() As (Padrao As Regex, Troca As String) = {
        (New Regex("\(\s*nolock\s*\)", OPCOES), ""),
        (New Regex("\bISNULL\s*\(", OPCOES), "COALESCE("),
        (New Regex("\bCONVERT\s*\(\s*NVARCHAR\s*\(\s*(\d+)\s*\)\s*,\s*(.+?)\s*,\s*120\s*\)", OPCOES),
            "LEFT(TO_CHAR($2, 'YYYY-MM-DD HH24:MI:SS'), $1)"),
        (New Regex("\bNVARCHAR\s*\(\s*MAX\s*\)", OPCOES), "TEXT"),
        (New Regex("\bNVARCHAR\b", OPCOES), "VARCHAR"),
        (New Regex("\bIMAGE\b", OPCOES), "BYTEA"),
        (New Regex("\bDATETIME\b", OPCOES), "TIMESTAMP")}
    Private ReadOnly m_Top As New Regex("^(\s*SELECT\s+)TOP\s+(\d+)\s", OPCOES)

    ''' <summary>
    ''' "SELECT TOP 1 ... (nolock) ..." gives "SELECT ... LIMIT 1": a leading TOP n becomes LIMIT n
    ''' at the end of the statement.
    ''' </summary>
    Public Function ParaPostgres(sSql As String) As String
        For Each oRegra In m_Regras
            sSql = oRegra.Padrao.Replace(sSql, oRegra.Troca)
        Next
        Dim oTop As Match = m_Top.Match(sSql)
        If oTop.Success Then
            sSql = oTop.Groups(1).Value & sSql.Substring(oTop.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & oTop.Groups(2).Value
        End If
        Return sSql
    End Function
End Module
