' Turns one stored sales document into a UBL-namespaced XML string, either an Invoice or a
' CreditNote, by reading SQL Server tables and writing each element as text. GetInfoDocumento must
' run first: it loads the header, checks that its SaftTipoDoc is 1, 2 or 4, and sets m_DocID,
' which every query in LoadDocumentoFT and LoadDocumentoNC filters on. Each Load method reads a
' billing e-mail, then one header row, then the ordered line rows, appending tags from the Faz
' helpers to a StringBuilder and handing each finished line to LoadInfoLinha or LoadInfoLinhaNC.
' All queries share one connection, so every reader is closed before the next command runs.
' Results come back as a Boolean with text in Mensagem, and the XML appears in DadosXML only after
' a full success.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports LorvoLio.Cyraren


''' <summary>
''' Holds the state of one document at a time. GetInfoDocumento fills the identity fields, and each
''' Load call overwrites DadosXML, NumeroTxt and possibly Mensagem, so reusing an instance for
''' another document means calling GetInfoDocumento again before loading. The company data in
''' m_Empresa stays fixed for the life of the instance and supplies the supplier party, the PDF
''' attachment path and the CIUSLine mode that decides how text rows are grouped with product lines.
''' </summary>
Public Class ClsDocExp
    ''' <summary>
    ''' Every query in the class runs on this connection. SqlClient allows one open data reader per
    ''' connection unless multiple active result sets are enabled, which is why each method closes
    ''' its reader before executing the next command. The constructor does not open it, and
    ''' ExecuteReader throws on a closed connection, so it must be open before any method runs.
    ''' </summary>
    Private m_Conn As SqlConnection
    ''' <summary>
    ''' Text of the last failure, prefixed with the step that failed, such as "Obter Documento:"
    ''' followed by the SQL error text. The class writes it only on failure paths and never clears
    ''' it, so after a successful call it can still hold an older message; read it only when a
    ''' method has returned False.
    ''' </summary>
    Private m_Mensagem As String
    ''' <summary>
    ''' Filled by GetInfoDocumento from the TxtNumDocumento column; both Load methods reset it to an
    ''' empty string at their start.
    ''' </summary>
    Private m_NumeroTxt As String
    ''' <summary>
    ''' SaftTipoDoc of the loaded document's type. GetInfoDocumento accepts only 1, 2 and 4 and
    ''' stores -1 when the document is not found; Tipo turns it into a two-letter code.
    ''' </summary>
    Private m_TipoDocMSG As Integer

    Private m_NossoID As String

    ''' <summary>
    ''' Primary key of the loaded document, inserted into every query of both Load methods. It is 0
    ''' before GetInfoDocumento runs and -1 after a lookup or load finds no row, so both Load
    ''' methods depend on a prior successful GetInfoDocumento.
    ''' </summary>
    Private m_DocID As Integer
    ''' <summary>
    ''' Number, type code and series of the document, set by GetInfoDocumento from the document row
    ''' and its TipoDocumento row and exposed through read-only properties; m_Estado keeps the
    ''' Facturado value of the same row.
    ''' </summary>
    Private m_DocNumero As Integer
    Private m_DocSigla As String
    Private m_DocSerie As String
    Private m_Estado As Integer

    'Dados Documento
    Private m_Empresa As ClsRead
    ''' <summary>
    ''' The finished XML. Each Load method empties it on entry and assigns the complete
    ''' StringBuilder text only as its very last step, after the line rows, so any failure leaves it
    ''' empty rather than holding a partial document.
    ''' </summary>
    Private m_DadosXML As String

    ''' <summary>
    ''' Keeps references to the caller's connection and company settings; nothing is queried until
    ''' GetInfoDocumento is called.
    ''' </summary>
    Sub New(oConn As SqlConnection, Info As ClsRead)
        m_Conn = oConn
        m_Empresa = Info
    End Sub

    ''' <summary>
    ''' Empty until a Load method has completed successfully.
    ''' </summary>
    Public ReadOnly Property DadosXML As String
        Get
            Return m_DadosXML
        End Get
    End Property

    ''' <summary>
    ''' Writable so a caller can clear or preset the message; the class itself only writes failure
    ''' text into it.
    ''' </summary>
    Public Property Mensagem As String
        Get
            Return m_Mensagem
        End Get
        Set(value As String)
            m_Mensagem = value
        End Set
    End Property

    Public ReadOnly Property NumeroTxt As String
        Get
            Return m_NumeroTxt
        End Get
    End Property

    Public ReadOnly Property DocNumero As Integer
        Get
            Return m_DocNumero
        End Get
    End Property

    Public ReadOnly Property DocSigla As String
        Get
            Return m_DocSigla
        End Get
    End Property

    Public ReadOnly Property DocSerie As String
        Get
            Return m_DocSerie
        End Get
    End Property

    ''' <summary>
    ''' Maps the stored SaftTipoDoc to a code: 1 gives FT, 2 gives ND, 4 gives NC. Any other value,
    ''' including the -1 stored for a missing document and the 0 held before any lookup, gives an
    ''' empty string.
    ''' </summary>
    Public ReadOnly Property Tipo As String
        Get
            Select Case m_TipoDocMSG
                Case 1
                    Return "FT"
                Case 2
                    Return "ND"
                Case 4
                    Return "NC"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Reads the document with key ID joined to its type and records its identity fields. It
    ''' returns True only when the row exists and its SaftTipoDoc is 1, 2 or 4. A missing row resets
    ''' m_DocID to -1; a disallowed type keeps the loaded fields but returns False with a message.
    ''' Because both Load methods query by m_DocID, callers run this first and load only when it
    ''' returns True.
    ''' </summary>
    Public Function GetInfoDocumento(ID As Integer) As Boolean
        GetInfoDocumento = True
        'Retorna o ID do Documento
        Dim sSql As String
        ' The INNER JOIN means a document whose IdTipoDoc has no TipoDocumento row returns nothing
        ' and is reported as not existing.
        sSql = "SELECT D.*, T.SaftTipoDoc, T.CodTipoDoc, T.SerieTipoDoc "
        sSql += " FROM Documento AS D "
        sSql += " INNER JOIN TipoDocumento AS T ON D.IdTipoDoc = T.IdTipoDoc "
        sSql += " WHERE IdDocumento = " & ID.ToString

        Dim MyCmd As New SqlCommand(sSql, m_Conn)
        Dim Dr As SqlDataReader = Nothing
        m_NumeroTxt = ""
        ' Only SqlException is caught here; on that path the function exits before the reader is
        ' touched, so Read never runs against a reader that was not opened.
        Try
            Dr = MyCmd.ExecuteReader()
        Catch ex As SqlException
            GetInfoDocumento = False
            m_Mensagem = "Obter Documento:" & ex.Message
        End Try
        If GetInfoDocumento = False Then
            Exit Function
        End If

        Try
            ' IdDocumento is the filter, so only the first row is read. Each GetValue result is
            ' converted implicitly to the field's type; a value that cannot be converted throws
            ' and ends in one of the catch branches below.
            If Dr.Read Then
                m_DocID = Dr.GetValue(Dr.GetOrdinal("IdDocumento"))
                m_DocNumero = Dr.GetValue(Dr.GetOrdinal("NumDocumento"))
                m_Estado = Dr.GetValue(Dr.GetOrdinal("Facturado"))
                m_DocSigla = Dr.GetValue(Dr.GetOrdinal("CodTipoDoc"))
                m_DocSerie = Dr.GetValue(Dr.GetOrdinal("SerieTipoDoc"))

                m_NumeroTxt = Dr.GetValue(Dr.GetOrdinal("TxtNumDocumento"))

                m_TipoDocMSG = Dr.GetValue(Dr.GetOrdinal("SaftTipoDoc"))
                ' 1, 2 and 4 are the only types Tipo can name; any other type keeps the loaded
                ' fields but returns False, so the caller does not go on to build XML for it.
                If m_TipoDocMSG = 1 Or m_TipoDocMSG = 2 Or m_TipoDocMSG = 4 Then
                    GetInfoDocumento = True
                Else
                    GetInfoDocumento = False
                    m_Mensagem = "Documento não autorizado para para este tipo de mensagem"
                End If
            Else
                ' Not found: the identity is reset to -1 and the number text cleared, so Tipo
                ' returns an empty string.
                m_DocID = -1
                m_TipoDocMSG = -1
                m_NumeroTxt = ""
                GetInfoDocumento = False
                m_Mensagem = "Documento não existe"
            End If

            ' Closing on every path, including both catches, frees the shared connection for the
            ' next command.
            Dr.Close()

        Catch ex As DataException
            Dr.Close()
            GetInfoDocumento = False
            m_Mensagem = "Dados Documento(D):" & ex.Message
        Catch ex As Exception
            Dr.Close()
            GetInfoDocumento = False
            m_Mensagem = "Dados Documento(G):" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds the CreditNote XML for the document in m_DocID. The steps run in a fixed order:
    ''' billing e-mail, the distinct numbers of the invoices its lines came from, the single header
    ''' row for header, party, delivery, tax and total elements, and then the ordered line rows. The
    ''' header reader must be closed before the line query because both use the same command and
    ''' connection. It returns True and fills DadosXML only when every step except the e-mail lookup
    ''' succeeds; otherwise Mensagem holds the reason.
    ''' </summary>
    Public Function LoadDocumentoNC() As Boolean
        LoadDocumentoNC = True

        ' Subquery giving one VAT exemption code and description for a document that has a zero
        ' rate in any of Iva1 to Iva4. Over its product lines taxed at 0 it takes, per line, the
        ' line's exemption entry, or the document's entry when the line's code is blank,
        ' preferring CodATIIva over CodIIva when it is not blank, and keeps the MAX of those
        ' codes. A document with no zero rate or no zero-rate product line gets no row, which the
        ' outer ISNULL turns into empty strings.
        Dim sSQLIsenc As String = " SELECT A.ID, A.CodIsencao, B.DescIIva as DescIsencao " &
                 " FROM (  " &
                 "  SELECT Z.IdDocumento AS ID,   " &
                 "  MAX( CASE WHEN LEN(RTRIM(LTRIM(ISNULL(TL.CodIIva,'')))) = 0   " &
                 "  THEN CASE WHEN LEN(RTRIM(LTRIM(ISNULL(TD.CodATIIva,'')))) = 0  " &
                 "  THEN ISNULL(TD.CodIIva,'') ELSE ISNULL(TD.CodATIIva,'') END   " &
                 "  ELSE    " &
                 "  CASE WHEN LEN(RTRIM(LTRIM(ISNULL(TL.CodATIIva,'')))) = 0        " &
                 "  THEN ISNULL(TL.CodIIva,'') ELSE ISNULL(TL.CodATIIva,'')  END END) AS CodIsencao   " &
                 " FROM Documento as Z   " &
                 " INNER JOIN LinhaDocumento AS W On Z.IdDocumento = W.IdDocumento   " &
                 " LEFT JOIN TipoIvaIsencao AS TD ON Z.CodIIVaDocumento = TD.CodIIva   " &
                 " LEFT JOIN TipoIvaIsencao AS TL ON W.CodIIVaLinhaDoc = TL.CodIIva   " &
                 " WHERE Z.IdDocumento = " & m_DocID.ToString & " AND ( Z.Iva1 = 0  or Z.Iva2 = 0  or Z.Iva3 = 0  or Z.Iva4 = 0 )   " &
                 " AND W.Idproduto > 0 AND W.IvaLinhaDoc =0   " &
                 " GROUP BY Z.IdDocumento   " &
                 " ) AS A   " &
                 " LEFT JOIN TipoIvaIsencao AS B ON A.CodIsencao= B.CodIIva "

        ' Header query. TOP 1 keeps a single row even when the delivery-location join matches
        ' several entries. CodigoPais is 'PT' when the document's country has no row in Paises,
        ' otherwise IsoPais, or CodPais when IsoPais is blank. The LocalEntrega join compares the
        ' unloading postal code of the DocumentoCarga row of type 1 with the entry's code padded
        ' with zeros and cut to eight characters, so "4000" becomes "40000000"; ComEntrega is that
        ' entry's IdEntrega, or -1 when nothing matched.
        Dim sSql As String = "SELECT TOP 1 D.*, E.ExtIdEntidade, T.SaftTipoDoc, T.SerieTipoDoc, " &
                 " ISNULL(L.EANEntrega,'') AS EANEntrega, " &
                 " ISNULL(L.NomeEntrega,'') AS NomeE, " &
                 " ISNULL(DC.Morada,'') AS MoradaE, ISNULL(DC.Localidade,'') AS LocalidadeE, " &
                 " ISNULL(DC.CPostal,'') AS CPostalE, ISNULL(DC.Pais,'') AS PaisE, ISNULL(L.IdEntrega,-1) AS ComEntrega, " &
                 " CASE WHEN ISNULL(P.CodPais,'') = '' THEN 'PT' ELSE " &
                 " CASE WHEN ISNULL(P.IsoPais,'') = '' THEN P.Codpais ELSE P.IsoPais END END AS CodigoPais, " &
                 " ISNULl(I.CodIsencao,'') AS CodIsencaoIva, ISNULl(I.DescIsencao,'') AS DescIsencaoIva " &
                 " FROM Documento AS D (nolock) " &
                 " INNER JOIN Cliente AS E (nolock) ON D.IdEntidade = E.IdEntidade " &
                 " INNER JOIN TipoDocumento AS T (nolock) ON D.IdTipoDoc = T.IdTipoDoc " &
                 " LEFT JOIN DocumentoCarga AS DC (nolock) ON ( D.IdDocumento = DC.IdDocumento " &
                 " AND DC.Tipo = 1 ) " &
                 " LEFT JOIN LocalEntrega AS L (nolock) ON ( DC.CPostal = SUBSTRING(L.CPostalEntrega + '00000000',1,8)  " &
                 " AND ActivoEntrega = 1 " &
                 " AND D.IdEntidade = L.IdEntidade " &
                 " AND D.TipoDestDocumento = L.TipoEntEntrega ) " &
                 " LEFT JOIN Paises AS P ON D.CodPaisDocumento = P.CodPais " &
                 " LEFT JOIN ( " & sSQLIsenc & ") AS I ON D.IdDocumento = I.ID " &
                 " WHERE D.IdDocumento = " & m_DocID.ToString


        Dim MyCmd As New SqlCommand(sSql, m_Conn)
        Dim Dr As SqlDataReader = Nothing

        Dim sValor As String = ""

        Dim dTotalInicialDoc As Decimal

        Dim dDatadoDoc As Date = Now

        Dim iIdEntidade As Integer = -1
        Dim oNotas As New GetNotas()

        Dim k As Integer = 0
        ' PDF phase flag: it is set to 1 just before the PDF file is read and back to 0 right
        ' after, so the generic catch can tell a failed PDF read from any other error. It stays -1
        ' when no PDF is attached.
        Dim iTemPDF As Integer = -1

        Dim sSigla As String = ""

        Dim sMoeda As String = "EUR"
        Dim sRefVat As String = "VAT"

        Dim sCodIva As String

        ' Pipe-separated numbers of the invoices this credit note's lines point to, filled by the
        ' origin query below and written as the billing reference.
        Dim sDocFTNo As String = ""
        Dim bFacturado As Integer

        m_NumeroTxt = ""
        Dim sbBuilder As New StringBuilder()

        m_DadosXML = ""

        Dim sEMail As String = ""
        ' The billing e-mail is best effort: any error here leaves sEMail empty, and the document
        ' still builds with an empty EndpointID.
        Try
            'Obter EMAIL de contacto Faturação
            Dim sAuxSQL As String
            ' For each contact row of the document type's IdTipoContacto, it picks the contact
            ' e-mail, or the client's own e-mail when the contact e-mail is blank, and MAX reduces
            ' the rows to one value. With no contact row the LEFT JOIN still yields one row whose
            ' contact e-mail is empty, so the client's e-mail is used.
            sAuxSQL = "SELECT MAX( CASE WHEN LEN(RTRIM(LTRIM(Email2))) = 0 THEN EMAIL1 ELSE EMAIL2 END) AS EMAIL " &
                    " FROM ( " &
                    "  select ISNULL(E.Emailentidade,'') AS Email1, ISNULL(CE.EmailContacto,'') AS Email2  " &
                    "   FROM Documento As D (nolock) " &
                    " INNER JOIN TipoDocumento AS T (nolock) ON D.IdTipoDoc = T.IdTipoDoc " &
                    " INNER JOIN Cliente AS E ON D.IdEntidade = E.IdEntidade  " &
                    " LEFT JOIN ClienteContacto AS CE (nolock) ON ( D.IdEntidade = CE.IdEntidade AND T.IdTipoContacto = CE.IdTipoContacto ) " &
                    " where d.iddocumento = " & m_DocID.ToString &
                    " ) AS X"
            sEMail = ""

            ' MyCmd is reused for the e-mail, header and line queries with only its CommandText
            ' changed, so the header text in sSql is put back before the header query runs.
            With MyCmd
                .CommandType = CommandType.Text
                .CommandText = sAuxSQL
                .Connection = m_Conn
            End With

            Dr = MyCmd.ExecuteReader()
            If Dr.Read Then
                sEMail = Dr.GetValue(Dr.GetOrdinal("EMAIL"))
            End If
            Dr.Close()

        Catch ex As Exception
            sEMail = ""
        End Try

        Dim strSQLMainOrigem As String
        ' Collects the distinct SAFT numbers of the documents referenced through IdDocOrigem by
        ' this document's lines. Rows with IdProduto 0 are excluded, and lines with no origin
        ' document drop out of the INNER JOIN.
        strSQLMainOrigem = "SELECT DISTINCT SAFT_txtNo AS DocFT " &
                " FROM LinhaDocumento AS L (nolock) " &
                " INNER JOIN Documento AS D (noLock) ON L.IdDocOrigem = D.IdDocumento " &
                " WHERE L.IdDocumento = " & m_DocID.ToString & " AND L.IdProduto <> 0 "
        Dim MyCmdO As New SqlClient.SqlCommand(strSQLMainOrigem, m_Conn)

        Try
            Dr = MyCmdO.ExecuteReader
            While Dr.Read
                ' Joins the numbers with "|": rows "FT A/1" and then "FT A/2" give "FT A/1|FT
                ' A/2". DISTINCT without ORDER BY leaves their order to the server.
                sDocFTNo = sDocFTNo & IIf(sDocFTNo.Length > 0, "|", "") & CStr(Dr.GetValue(Dr.GetOrdinal("DocFT")))
            End While
        Catch ex As Exception
            ' Unlike the e-mail lookup, a failure here stops the build: the result goes False and
            ' the header query is skipped.
            LoadDocumentoNC = False
            m_Mensagem = "Obter faturas associadas:" & ex.Message
        End Try

        ' Closed in its own Try so that a failed close cannot change the result already decided
        ' above.
        Try
            Dr.Close()
        Catch ex As Exception

        End Try

        ' The header query runs only when the origin lookup succeeded; only an SqlException from
        ' it is caught here.
        If LoadDocumentoNC = True Then
            Try
                MyCmd.CommandType = CommandType.Text
                MyCmd.CommandText = sSql
                MyCmd.Connection = m_Conn

                Dr = MyCmd.ExecuteReader()
            Catch ex As SqlException
                LoadDocumentoNC = False
                m_Mensagem = "Obter Documento:" & ex.Message
            End Try

        End If
        Dim sBuilder As String

        ' The XML declaration and the root element with its UBL namespaces are appended even when
        ' an earlier step failed, but the text reaches m_DadosXML only at the end of the success
        ' path.
        sBuilder = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbNewLine &
                   "<CreditNote" & vbNewLine &
                   "       xmlns = ""urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2""" & vbNewLine &
                   "       xmlns:cbc = ""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2""" & vbNewLine &
                   "       xmlns:cac=""urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"">" & vbNewLine

        sbBuilder.Append(sBuilder)

        If LoadDocumentoNC Then
            Try
                ' One header row drives everything up to the totals; with no row the document is
                ' reported as not existing and nothing more is built.
                If Dr.Read Then

                    'Cod CustomandID
                    sValor = "urn:cen.eu:en16931:2017#compliant#urn:feap.gov.pt:CIUS-PT:2.1.2."
                    Dim FieldX As String
                    ' Fixed customization identifier, written as the first child of the root.
                    FieldX = FazItem(1, "cbc:CustomizationID", sValor)
                    sbBuilder.Append(FieldX)

                    'Codigo Origem Cliente
                    iIdEntidade = Dr.GetValue(Dr.GetOrdinal("IdEntidade"))

                    'ID (Numero)
                    sValor = Dr.GetValue(Dr.GetOrdinal("SAFT_TxtNo"))
                    ' The document number held in SAFT_TxtNo becomes the credit note's ID.
                    FieldX = FazItem(1, "cbc:ID", sValor)
                    sbBuilder.Append(FieldX)

                    'Data do Documento
                    sValor = "" & Dr.GetValue(Dr.GetOrdinal("DataEmiDocumento"))
                    ' The issue date is the column value converted to text by the concatenation,
                    ' not a reformatted date.
                    FieldX = FazItem(1, "cbc:IssueDate", sValor)
                    sbBuilder.Append(FieldX)

                    ' Fixed type code for every document built by this method; the invoice builder
                    ' uses 380.
                    sValor = "381"
                    FieldX = FazItem(1, "cbc:CreditNoteTypeCode", sValor)
                    sbBuilder.Append(FieldX)

                    'obter o ATAssinatura
                    sSigla = Dr.GetValue(Dr.GetOrdinal("SAFT_Assinatura"))
                    ' Takes the characters at positions 0, 10, 20 and 30 of the stored signature
                    ' to make a four-character code used in two of the notes below. A signature
                    ' shorter than 31 characters cannot supply position 30, so "????" is used
                    ' instead.
                    If sSigla.Length < 31 Then
                        sSigla = "????"
                    Else
                        sSigla = sSigla.Substring(0, 1) & sSigla.Substring(10, 1) & sSigla.Substring(20, 1) & sSigla.Substring(30, 1)
                    End If

                    ' Three fixed notes in a fixed order: program number, the four-character code,
                    ' and a description that repeats the code.
                    sValor = "#NUMBER@ATCERTIFIEDPROGRAM#0047/AT#"
                    FieldX = FazItem(1, "cbc:Note", sValor)
                    sbBuilder.Append(FieldX)

                    sValor = "#HASHCODE@ATCERTIFIEDPROGRAM#" & sSigla & "#"
                    FieldX = FazItem(1, "cbc:Note", sValor)
                    sbBuilder.Append(FieldX)

                    sValor = "#DESCRIPTION@ATCERTIFIEDPROGRAM#" & sSigla & "-Processado por programa certificado n.0047/AT.#"
                    FieldX = FazItem(1, "cbc:Note", sValor)
                    sbBuilder.Append(FieldX)

                    'Existe alguma Observação no Documento
                    sValor = "" & Dr.GetValue(Dr.GetOrdinal("ObsDoc"))
                    ' Observations become extra notes. The trimmed text has its line breaks turned
                    ' into "|" and is then split on "|", so any "|" already in the text also
                    ' starts a new note.
                    sValor = sValor.Trim
                    If sValor.Length > 0 Then
                        sValor = sValor.Replace(vbNewLine, "|")
                        Dim sObsAux() As String
                        sObsAux = sValor.Split("|")
                        ' Each piece is cut to 500 characters, so a 620-character line keeps its
                        ' first 500. Blank pieces left by empty lines in the middle are still
                        ' written, as empty notes.
                        For k = 0 To sObsAux.Length - 1
                            sValor = sObsAux(k)
                            If sValor.Length > 500 Then
                                sValor = sValor.Substring(0, 500)
                            End If

                            FieldX = FazItem(1, "cbc:Note", sValor)
                            sbBuilder.Append(FieldX)
                        Next

                    End If

                    'Cod Moeda
                    sValor = sMoeda
                    ' The currency is fixed at EUR for the document and for every amount written
                    ' below.
                    FieldX = FazItem(1, "cbc:DocumentCurrencyCode", sValor)
                    sbBuilder.Append(FieldX)


                    'Obter a referencia do documento de origem
                    bFacturado = CInt(Dr.GetValue(Dr.GetOrdinal("Facturado")))


                    'Referencia de Encomenda
                    Dim sEncomenda As String
                    ' The external order reference is written only when non-empty and is cut to 20
                    ' characters here, so a 26-character reference keeps its first 20; the invoice
                    ' builder writes it uncut.
                    sEncomenda = Dr.GetValue(Dr.GetOrdinal("RefExtDocumento"))
                    If sEncomenda.Length > 0 Then
                        If sEncomenda.Length > 20 Then
                            sEncomenda = sEncomenda.Substring(0, 20)
                        End If
                        FieldX = FazTag(1, "cac:OrderReference")
                        sbBuilder.Append(FieldX)

                        FieldX = FazItem(2, "cbc:ID", sEncomenda)
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(1, "/cac:OrderReference")
                        sbBuilder.Append(FieldX)
                    End If


                    Dim sNumDocOR As String
                    ' With no origin invoice the billing reference still gets a value, the literal
                    ' "RAPPEL", so the BillingReference block is written for every credit note.
                    sNumDocOR = sDocFTNo
                    If sNumDocOR.Length = 0 Then
                        sNumDocOR = "RAPPEL"
                    End If

                    FieldX = FazTag(1, "cac:BillingReference")
                    sbBuilder.Append(FieldX)

                    FieldX = FazTag(2, "cac:InvoiceDocumentReference")
                    sbBuilder.Append(FieldX)

                    FieldX = FazItem(3, "cbc:ID", sNumDocOR)
                    sbBuilder.Append(FieldX)

                    FieldX = FazTag(2, "/cac:InvoiceDocumentReference")
                    sbBuilder.Append(FieldX)

                    FieldX = FazTag(1, "/cac:BillingReference")
                    sbBuilder.Append(FieldX)

                    'Obter o ATCUD
                    sSigla = Dr.GetValue(Dr.GetOrdinal("ATCUD"))
                    ' The ATCUD code, when present, goes in its own AdditionalDocumentReference
                    ' with schemeID ANG, written through FazItemSchemed, which does not escape it.
                    If sSigla.Length > 0 Then

                        FieldX = FazTag(1, "cac:AdditionalDocumentReference")
                        sbBuilder.Append(FieldX)

                        FieldX = FazItemSchemed(2, "cbc:ID", "ANG", sSigla)
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(1, "/cac:AdditionalDocumentReference")
                        sbBuilder.Append(FieldX)
                    End If

                    ' The PDF block is written only when the company settings report that the file
                    ' exists. The whole file is embedded as Base64 inside the XML, which makes
                    ' that part about four thirds of the file size.
                    If m_Empresa.FilePDFExiste Then

                        FieldX = FazTag(1, "cac:AdditionalDocumentReference")
                        sbBuilder.Append(FieldX)

                        ' The DocID is padded to ten digits, so 42 gives "DOC0000000042".
                        sValor = "DOC" & m_Empresa.DocID.ToString("0000000000")
                        FieldX = FazItem(2, "cbc:ID", sValor)
                        sbBuilder.Append(FieldX)


                        sValor = "Versão PDF do documento"
                        FieldX = FazItem(2, "cbc:DocumentDescription", sValor)
                        sbBuilder.Append(FieldX)

                        iTemPDF = 1

                        ' GetBytesOfFile returns Nothing when the file is missing, and
                        ' Convert.ToBase64String then throws ArgumentNullException; with iTemPDF
                        ' still 1, the generic catch reports it as a missing PDF.
                        Dim binary() As Byte = GetBytesOfFile(m_Empresa.FilePDF)
                        Dim sStringResultado As String = Convert.ToBase64String(binary)

                        iTemPDF = 0

                        FieldX = FazTag(1, "cac:Attachment")
                        sbBuilder.Append(FieldX)

                        ' This AttachmentType object only holds the values for this block and is
                        ' dropped at End With; the XML comes from the FazItemMimeCode string, with
                        ' the filename reduced to its last path segment.
                        With New AttachmentType()
                            .EmbeddedDocumentBinaryObject = New EmbeddedDocumentBinaryObjectType()
                            With .EmbeddedDocumentBinaryObject
                                .filename = GetBaseNameFile(m_Empresa.FilePDF)
                                .mimeCode = "application/pdf"
                                .Value = binary

                                FieldX = FazItemMimeCode(2, "cbc:EmbeddedDocumentBinaryObject", .mimeCode, .filename, sStringResultado)
                                sbBuilder.Append(FieldX)
                            End With
                        End With

                        FieldX = FazTag(1, "/cac:Attachment")
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(1, "/cac:AdditionalDocumentReference")
                        sbBuilder.Append(FieldX)

                    End If


                    '############################################################################################
                    '  DADOS DO FORNECEDOR
                    '############################################################################################
                    FieldX = FazTag(1, "cac:AccountingSupplierParty")
                    sbBuilder.Append(FieldX)

                    ' Supplier party, taken from the company settings in m_Empresa. The typed
                    ' objects built in this block are discarded at End With; only the appended
                    ' strings reach the output.
                    With New SupplierPartyType1()
                        ' The eSPap account ID is set on the object only; no element is appended
                        ' for it, so it does not appear in this XML.
                        If m_Empresa.eSPapOK Then
                            .CustomerAssignedAccountID = New CustomerAssignedAccountIDType()
                            .CustomerAssignedAccountID.Value = m_Empresa.eSPapID
                        End If

                        .Party = New PartySupplierType
                        FieldX = FazTag(2, "cac:Party")
                        sbBuilder.Append(FieldX)

                        .Party.PartyName = New PartyNameType()
                        FieldX = FazTag(3, "cac:PartyName")
                        sbBuilder.Append(FieldX)

                        .Party.PartyName.Name = New NameType1()
                        .Party.PartyName.Name.Value = m_Empresa.Empresa
                        FieldX = FazItem(4, "cbc:Name", .Party.PartyName.Name.Value)
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(3, "/cac:PartyName")
                        sbBuilder.Append(FieldX)

                        .Party.PostalAddress = New AddressType1()
                        FieldX = FazTag(3, "cac:PostalAddress")
                        sbBuilder.Append(FieldX)

                        With .Party.PostalAddress
                            .StreetName = New StreetNameType()
                            .StreetName.Value = m_Empresa.Morada
                            FieldX = FazItem(4, "cbc:StreetName", .StreetName.Value)
                            sbBuilder.Append(FieldX)

                            .CityName = New CityNameType()
                            .CityName.Value = m_Empresa.Cidade
                            FieldX = FazItem(4, "cbc:CityName", .CityName.Value)
                            sbBuilder.Append(FieldX)

                            .PostalZone = New PostalZoneType()
                            .PostalZone.Value = m_Empresa.CPostal
                            FieldX = FazItem(4, "cbc:PostalZone", .PostalZone.Value)
                            sbBuilder.Append(FieldX)

                            .Country = New CountryType1()
                            FieldX = FazTag(4, "cac:Country")
                            sbBuilder.Append(FieldX)

                            .Country.IdentificationCode = New IdentificationCodeType()
                            .Country.IdentificationCode.Value = m_Empresa.Pais
                            FieldX = FazItem(5, "cbc:IdentificationCode", .Country.IdentificationCode.Value)
                            sbBuilder.Append(FieldX)

                            FieldX = FazTag(4, "/cac:Country")
                            sbBuilder.Append(FieldX)
                        End With

                        FieldX = FazTag(3, "/cac:PostalAddress")
                        sbBuilder.Append(FieldX)

                        .Party.PartyTaxScheme = New PartyTaxSchemeType1()
                        FieldX = FazTag(3, "cac:PartyTaxScheme")
                        sbBuilder.Append(FieldX)

                        With .Party.PartyTaxScheme

                            .CompanyID = New CompanyIDType() ' - Nº contribuinte com o País
                            ' The company VAT ID is the country code directly followed by the NIF,
                            ' so "PT" and a nine-digit NIF give an eleven-character value.
                            .CompanyID.Value = m_Empresa.Pais & m_Empresa.NIF
                            FieldX = FazItem(4, "cbc:CompanyID", .CompanyID.Value)
                            sbBuilder.Append(FieldX)

                            .TaxScheme = New TaxSchemeType1()
                            FieldX = FazTag(4, "cac:TaxScheme")
                            sbBuilder.Append(FieldX)

                            .TaxScheme.ID = New IDType
                            .TaxScheme.ID.Value = sRefVat
                            FieldX = FazItem(5, "cbc:ID", .TaxScheme.ID.Value)
                            sbBuilder.Append(FieldX)

                            FieldX = FazTag(4, "/cac:TaxScheme")
                            sbBuilder.Append(FieldX)

                        End With
                        FieldX = FazTag(3, "/cac:PartyTaxScheme")
                        sbBuilder.Append(FieldX)

                        ' PartyLegalEntity is always written with the company name. CompanyID is
                        ' added only when CSNumero is non-empty; a positive CSocial with an empty
                        ' CSNumero creates the object but writes nothing more.
                        FieldX = FazTag(3, "cac:PartyLegalEntity")
                        sbBuilder.Append(FieldX)
                        FieldX = FazItem(4, "cbc:RegistrationName", m_Empresa.Empresa)
                        sbBuilder.Append(FieldX)


                        If (m_Empresa.CSNumero.Length > 0 Or m_Empresa.CSocial > 0) Then
                            .Party.PartyLegalEntity = New PartyLegalEntityType
                            With .Party.PartyLegalEntity
                                If m_Empresa.CSNumero.Length > 0 Then
                                    .CompanyID = New CompanyIDType()
                                    .CompanyID.Value = m_Empresa.CSNumero
                                    FieldX = FazItem(4, "cbc:CompanyID", .CompanyID.Value)
                                    sbBuilder.Append(FieldX)
                                End If
                            End With

                        End If
                        FieldX = FazTag(3, "/cac:PartyLegalEntity")
                        sbBuilder.Append(FieldX)

                        'ContactType   1 para 0..1
                        If m_Empresa.Telefone.Length > 0 Or m_Empresa.Email.Length > 0 Then
                            ' Contact is written only when there is a phone or an e-mail, and
                            ' inside it each child only when its own value is non-empty.
                            .Party.Contact = New ContactType()
                            FieldX = FazTag(3, "cac:Contact")
                            sbBuilder.Append(FieldX)
                            If m_Empresa.Telefone.Length > 0 Then
                                'Telefone
                                .Party.Contact.Telephone = New TelephoneType
                                .Party.Contact.Telephone.Value = m_Empresa.Telefone
                                FieldX = FazItem(4, "cbc:Telephone", .Party.Contact.Telephone.Value)
                                sbBuilder.Append(FieldX)

                            End If

                            If m_Empresa.Email.Length > 0 Then
                                'EMail
                                .Party.Contact.ElectronicMail = New ElectronicMailType
                                .Party.Contact.ElectronicMail.Value = m_Empresa.Email
                                FieldX = FazItem(4, "cbc:ElectronicMail", .Party.Contact.ElectronicMail.Value)
                                sbBuilder.Append(FieldX)

                            End If
                            FieldX = FazTag(3, "/cac:Contact")
                            sbBuilder.Append(FieldX)
                        End If


                    End With
                    ' These closing tags follow End With but still close the Party and supplier
                    ' elements opened inside it.
                    FieldX = FazTag(2, "/cac:Party")
                    sbBuilder.Append(FieldX)

                    FieldX = FazTag(1, "/cac:AccountingSupplierParty")
                    sbBuilder.Append(FieldX)

                    '############################################################################################
                    '  DADOS DO CLIENTE
                    '############################################################################################
                    With New ASSupplierType
                        ' Customer party, read from the client columns of the header row.
                        FieldX = FazTag(1, "cac:AccountingCustomerParty")
                        sbBuilder.Append(FieldX)

                        .Party = New ASPartySupplierType
                        FieldX = FazTag(2, "cac:Party")
                        sbBuilder.Append(FieldX)

                        ' EndpointID carries the billing e-mail found earlier, with scheme EMAIL;
                        ' it is written even when the lookup gave an empty string.
                        FieldX = FazItemSchemed(3, "cbc:EndpointID", "EMAIL", sEMail)
                        sbBuilder.Append(FieldX)


                        .Party.PartyName = New PartyNameType()
                        FieldX = FazTag(3, "cac:PartyName")
                        sbBuilder.Append(FieldX)

                        .Party.PartyName.Name = New NameType1()
                        .Party.PartyName.Name.Value = Dr.GetValue(Dr.GetOrdinal("NomeCliente"))
                        FieldX = FazItem(4, "cbc:Name", .Party.PartyName.Name.Value)
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(3, "/cac:PartyName")
                        sbBuilder.Append(FieldX)

                        .Party.PostalAddress = New AddressType()
                        FieldX = FazTag(3, "cac:PostalAddress")
                        sbBuilder.Append(FieldX)

                        .Party.PostalAddress.StreetName = New StreetNameType()
                        .Party.PostalAddress.StreetName.Value = Dr.GetValue(Dr.GetOrdinal("MoradaCliente"))
                        FieldX = FazItem(4, "cbc:StreetName", .Party.PostalAddress.StreetName.Value)
                        sbBuilder.Append(FieldX)

                        .Party.PostalAddress.PostalZone = New PostalZoneType()
                        .Party.PostalAddress.PostalZone.Value = Dr.GetValue(Dr.GetOrdinal("CPostalCliente"))
                        FieldX = FazItem(4, "cbc:PostalZone", .Party.PostalAddress.PostalZone.Value)
                        sbBuilder.Append(FieldX)

                        .Party.PostalAddress.Country = New CountryType()
                        FieldX = FazTag(4, "cac:Country")
                        sbBuilder.Append(FieldX)

                        .Party.PostalAddress.Country.IdentificationCode = New IdentificationCodeType()
                        ' CodigoPais is the country code derived in the header query; it also
                        ' prefixes the customer VAT ID below.
                        .Party.PostalAddress.Country.IdentificationCode.Value = Dr.GetValue(Dr.GetOrdinal("CodigoPais")) 'ISO 3166
                        FieldX = FazItem(5, "cbc:IdentificationCode", .Party.PostalAddress.Country.IdentificationCode.Value)
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(4, "/cac:Country")
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(3, "/cac:PostalAddress")
                        sbBuilder.Append(FieldX)

                        .Party.PartyTaxScheme = New PartyTaxSchemeType1()
                        FieldX = FazTag(3, "cac:PartyTaxScheme")
                        sbBuilder.Append(FieldX)

                        .Party.PartyTaxScheme.CompanyID = New CompanyIDType()
                        ' Customer VAT ID: country code plus the taxpayer number with spaces and
                        ' dots removed, so "PT" and "123 456.789" give "PT123456789".
                        .Party.PartyTaxScheme.CompanyID.Value = CStr(Dr.GetValue(Dr.GetOrdinal("CodigoPais"))) & CStr(Dr.GetValue(Dr.GetOrdinal("NContribuinteCliente"))).Replace(" ", "").Replace(".", "")
                        FieldX = FazItem(4, "cbc:CompanyID", .Party.PartyTaxScheme.CompanyID.Value)
                        sbBuilder.Append(FieldX)

                        .Party.PartyTaxScheme.TaxScheme = New TaxSchemeType1()
                        FieldX = FazTag(4, "cac:TaxScheme")
                        sbBuilder.Append(FieldX)

                        .Party.PartyTaxScheme.TaxScheme.ID = New IDType
                        .Party.PartyTaxScheme.TaxScheme.ID.Value = sRefVat
                        FieldX = FazItem(5, "cbc:ID", .Party.PartyTaxScheme.TaxScheme.ID.Value)
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(4, "/cac:TaxScheme")
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(3, "/cac:PartyTaxScheme")
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(3, "cac:PartyLegalEntity")
                        sbBuilder.Append(FieldX)
                        ' The registration name repeats the customer name read for PartyName.
                        FieldX = FazItem(4, "cbc:RegistrationName", .Party.PartyName.Name.Value)
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(3, "/cac:PartyLegalEntity")
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(2, "/cac:Party")
                        sbBuilder.Append(FieldX)

                    End With

                    FieldX = FazTag(1, "/cac:AccountingCustomerParty")
                    sbBuilder.Append(FieldX)

                    '############################################################################################
                    '  LOCAL ENTREGA
                    '############################################################################################'
                    Dim aDelivery() As DeliveryType1 = {New DeliveryType1()}
                    ' One Delivery element is always written, with the unloading date and either
                    ' the matched delivery location or the client's own address.
                    FieldX = FazTag(1, "cac:Delivery")
                    sbBuilder.Append(FieldX)

                    With aDelivery(0)
                        ' CDate parses the text of DataDescarga; an empty or unparsable value
                        ' throws and the whole build fails with the (G) message.
                        sValor = "" & Dr.GetValue(Dr.GetOrdinal("DataDescarga"))
                        .ActualDeliveryDate = New ActualDeliveryDateType()
                        .ActualDeliveryDate.Value = CDate(sValor)
                        FieldX = FazItem(2, "cbc:ActualDeliveryDate", sValor)
                        sbBuilder.Append(FieldX)

                        ' Source choice: when ComEntrega is above 0 a LocalEntrega row matched, so
                        ' name and address come from the delivery columns; otherwise LocalDescarga
                        ' and the client's address and country are used.
                        Dim sLocal As String = ""
                        Dim sMorada As String = ""
                        Dim sLocalidade As String = ""
                        Dim sCPostal As String = ""
                        Dim sPais As String = ""


                        'Obter dados da descarga
                        If CInt("" & Dr.GetValue(Dr.GetOrdinal("ComEntrega"))) > 0 Then
                            'Há dados da entrega
                            sLocal = "" & Dr.GetValue(Dr.GetOrdinal("NomeE"))
                            sMorada = "" & Dr.GetValue(Dr.GetOrdinal("MoradaE"))
                            sLocalidade = "" & Dr.GetValue(Dr.GetOrdinal("LocalidadeE"))
                            sCPostal = "" & Dr.GetValue(Dr.GetOrdinal("CPostalE"))
                            sPais = "" & Dr.GetValue(Dr.GetOrdinal("PaisE"))
                        Else
                            sLocal = "" & Dr.GetValue(Dr.GetOrdinal("LocalDescarga"))
                            sMorada = "" & Dr.GetValue(Dr.GetOrdinal("MoradaCliente"))
                            sLocalidade = "" & Dr.GetValue(Dr.GetOrdinal("LocalidadeCliente"))
                            sCPostal = "" & Dr.GetValue(Dr.GetOrdinal("CPostalCliente"))
                            sPais = "" & Dr.GetValue(Dr.GetOrdinal("CodigoPais"))
                        End If
                        ' A blank street, city or postal code is replaced with a placeholder so
                        ' each address child has text.
                        If sMorada.Trim.Length = 0 Then
                            sMorada = "«Não indicada»"
                        End If
                        If sLocalidade.Trim.Length = 0 Then
                            sLocalidade = "«Não indicada»"
                        End If
                        If sCPostal.Trim.Length = 0 Then
                            sCPostal = "«Não indicado»"
                        End If


                        .DeliveryLocation = New LocationType1()
                        FieldX = FazTag(2, "cac:DeliveryLocation")
                        sbBuilder.Append(FieldX)

                        ' The Integer Length converts to Boolean, so any non-empty location name
                        ' is written as the location ID.
                        If sLocal.Length Then
                            .DeliveryLocation.ID = New IDType()
                            .DeliveryLocation.ID.Value = sLocal
                            FieldX = FazItem(2, "cbc:ID", .DeliveryLocation.ID.Value)
                            sbBuilder.Append(FieldX)

                        End If


                        .DeliveryLocation.Address = New AddressType()
                        FieldX = FazTag(3, "cac:Address")
                        sbBuilder.Append(FieldX)

                        With .DeliveryLocation.Address
                            .StreetName = New StreetNameType()
                            .StreetName.Value = sMorada
                            FieldX = FazItem(4, "cbc:StreetName", .StreetName.Value)
                            sbBuilder.Append(FieldX)

                            .CityName = New CityNameType()
                            .CityName.Value = sLocalidade
                            FieldX = FazItem(4, "cbc:CityName", .CityName.Value)
                            sbBuilder.Append(FieldX)

                            .PostalZone = New PostalZoneType()
                            .PostalZone.Value = sCPostal
                            FieldX = FazItem(4, "cbc:PostalZone", .PostalZone.Value)
                            sbBuilder.Append(FieldX)

                            .Country = New CountryType()
                            FieldX = FazTag(4, "cac:Country")
                            sbBuilder.Append(FieldX)

                            .Country.IdentificationCode = New IdentificationCodeType()
                            .Country.IdentificationCode.Value = sPais
                            FieldX = FazItem(5, "cbc:IdentificationCode", .Country.IdentificationCode.Value)
                            sbBuilder.Append(FieldX)

                            FieldX = FazTag(4, "/cac:Country")
                            sbBuilder.Append(FieldX)
                        End With

                        FieldX = FazTag(3, "/cac:Address")
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(2, "/cac:DeliveryLocation")
                        sbBuilder.Append(FieldX)

                    End With

                    FieldX = FazTag(1, "/cac:Delivery")
                    sbBuilder.Append(FieldX)

                    ' Payment terms text, with "N/Indicado" when empty; the invoice builder writes
                    ' no PaymentTerms block.
                    sValor = Dr.GetValue(Dr.GetOrdinal("DescPagDocumento"))
                    If sValor.Length = 0 Then
                        sValor = "N/Indicado"
                    End If

                    FieldX = FazTag(1, "cac:PaymentTerms")
                    sbBuilder.Append(FieldX)

                    FieldX = FazItem(4, "cbc:Note", sValor)
                    sbBuilder.Append(FieldX)

                    FieldX = FazTag(1, "/cac:PaymentTerms")
                    sbBuilder.Append(FieldX)

                    '############################################################################################
                    '  TOTAIS DO DOCUMENTO
                    '############################################################################################'
                    With New TaxTotalType1()
                        ' Tax total: the document's VAT total first, then one subtotal per rate
                        ' slot in use.
                        FieldX = FazTag(1, "cac:TaxTotal")
                        sbBuilder.Append(FieldX)

                        '  TaxAmountType
                        .TaxAmount = New TaxAmountType()
                        .TaxAmount.currencyID = sMoeda
                        .TaxAmount.Value = Dr.GetValue(Dr.GetOrdinal("TotIva"))
                        FieldX = FazItemMoeda(2, "cbc:TaxAmount", .TaxAmount.currencyID, .TaxAmount.Value)
                        sbBuilder.Append(FieldX)

                        Dim TaxSubTotalCount As Integer = -1
                        Dim dValTributavel As Decimal = 0
                        Dim dValImposto As Decimal = 0
                        Dim dValIvaPerc As Decimal = 0
                        Dim iIva As Integer = 1
                        ' Walks the four rate slots Iva1 to Iva4 with their IncIva (taxable base)
                        ' and ValIva (tax) columns. A slot with a negative rate is skipped, so a
                        ' document with slots 1 and 3 in use and slots 2 and 4 at -1 gets two
                        ' subtotals; a zero rate counts as used.
                        Do While iIva <= 4
                            dValIvaPerc = Dr.GetValue(Dr.GetOrdinal("Iva" & iIva.ToString))
                            If dValIvaPerc >= 0 Then
                                'Cada taxa de Iva tem linha nova
                                dValTributavel = Dr.GetValue(Dr.GetOrdinal("IncIva" & iIva.ToString))
                                dValImposto = Dr.GetValue(Dr.GetOrdinal("ValIva" & iIva.ToString))

                                TaxSubTotalCount += 1

                                ' The subtotal array grows by one for each used slot, keeping
                                ' earlier entries; the first used slot lands at index 0 whatever
                                ' its slot number.
                                ReDim Preserve .TaxSubtotal(TaxSubTotalCount)

                                .TaxSubtotal(TaxSubTotalCount) = New TaxTotalTypeTaxSubtotal()

                                FieldX = FazTag(2, "cac:TaxSubtotal")
                                sbBuilder.Append(FieldX)

                                With .TaxSubtotal(TaxSubTotalCount)
                                    .TaxableAmount = New TaxableAmountType()
                                    .TaxableAmount.currencyID = sMoeda
                                    .TaxableAmount.Value = dValTributavel
                                    FieldX = FazItemMoeda(3, "cbc:TaxableAmount", .TaxableAmount.currencyID, .TaxableAmount.Value)
                                    sbBuilder.Append(FieldX)

                                    .TaxAmount = New TaxAmountType()
                                    .TaxAmount.currencyID = sMoeda
                                    .TaxAmount.Value = dValImposto
                                    FieldX = FazItemMoeda(3, "cbc:TaxAmount", .TaxAmount.currencyID, .TaxAmount.Value)
                                    sbBuilder.Append(FieldX)

                                    .TaxCategory = New TaxTotalTypeTaxSubtotalTaxCategory()
                                    FieldX = FazTag(3, "cac:TaxCategory")
                                    sbBuilder.Append(FieldX)

                                    ' Category from the rate: 0 gives ISE; 23, 21 and 20 give NOR;
                                    ' 13, 12 and 10 give INT; 6, 5 and 4 give RED; any other rate
                                    ' also gives NOR. A 13 percent slot therefore gets INT, and an
                                    ' 18 percent slot gets NOR.
                                    Select Case dValIvaPerc
                                        Case 0
                                            sCodIva = "ISE"
                                        Case 23, 21, 20
                                            sCodIva = "NOR"
                                        Case 13, 12, 10
                                            sCodIva = "INT"
                                        Case 6, 5, 4
                                            sCodIva = "RED"
                                        Case Else
                                            sCodIva = "NOR"
                                    End Select
                                    .TaxCategory.ID = New IDType()
                                    .TaxCategory.ID.Value = sCodIva
                                    FieldX = FazItem(4, "cbc:ID", .TaxCategory.ID.Value)
                                    sbBuilder.Append(FieldX)

                                    .TaxCategory.Percent = New PercentType1()
                                    .TaxCategory.Percent.Value = dValIvaPerc
                                    ' The rate is formatted with two decimals and any comma
                                    ' replaced by a point, so 6 becomes "6.00" even under a
                                    ' culture that writes a decimal comma.
                                    FieldX = FazItem(4, "cbc:Percent", .TaxCategory.Percent.Value.ToString("#0.00").Replace(",", "."))
                                    sbBuilder.Append(FieldX)

                                    ' Zero-rate subtotals take the document-level exemption code
                                    ' and reason from the header query; when several slots are at
                                    ' zero, each gets the same pair.
                                    If dValIvaPerc = 0 Then
                                        .TaxCategory.TaxExemptionReasonCode = New TaxExemptionReasonCodeType()
                                        .TaxCategory.TaxExemptionReasonCode.Value = Dr.GetValue(Dr.GetOrdinal("CodIsencaoIva"))
                                        FieldX = FazItem(4, "cbc:TaxExemptionReasonCode", .TaxCategory.TaxExemptionReasonCode.Value)
                                        sbBuilder.Append(FieldX)

                                        .TaxCategory.TaxExemptionReason = New TaxExemptionReasonType()
                                        .TaxCategory.TaxExemptionReason.Value = Dr.GetValue(Dr.GetOrdinal("DescIsencaoIva"))
                                        FieldX = FazItem(4, "cbc:TaxExemptionReason", .TaxCategory.TaxExemptionReason.Value)
                                        sbBuilder.Append(FieldX)
                                    End If

                                    .TaxCategory.TaxScheme = New TaxSchemeType1()
                                    FieldX = FazTag(4, "cac:TaxScheme")
                                    sbBuilder.Append(FieldX)

                                    .TaxCategory.TaxScheme.ID = New IDType
                                    .TaxCategory.TaxScheme.ID.Value = sRefVat
                                    FieldX = FazItem(5, "cbc:ID", .TaxCategory.TaxScheme.ID.Value)
                                    sbBuilder.Append(FieldX)

                                    FieldX = FazTag(4, "/cac:TaxScheme")
                                    sbBuilder.Append(FieldX)

                                    FieldX = FazTag(3, "/cac:TaxCategory")
                                    sbBuilder.Append(FieldX)

                                End With
                                FieldX = FazTag(2, "/cac:TaxSubtotal")
                                sbBuilder.Append(FieldX)
                            End If
                            iIva += 1
                        Loop

                    End With

                    FieldX = FazTag(1, "/cac:TaxTotal")
                    sbBuilder.Append(FieldX)

                    Dim oTotais As New MonetaryTotalType1()
                    FieldX = FazTag(1, "cac:LegalMonetaryTotal")
                    sbBuilder.Append(FieldX)

                    ' The net total is TotDoc minus TotIva, so 123.00 and 23.00 give 100.00,
                    ' written both as LineExtensionAmount and as TaxExclusiveAmount.
                    ' TaxInclusiveAmount and PayableAmount are both TotDoc, so no prepaid or
                    ' rounding amount appears.
                    dTotalInicialDoc = CDec(Dr.GetValue(Dr.GetOrdinal("TotDoc"))) - CDec(Dr.GetValue(Dr.GetOrdinal("TotIva")))

                    oTotais.LineExtensionAmount = New LineExtensionAmountType()
                    oTotais.LineExtensionAmount.currencyID = sMoeda
                    oTotais.LineExtensionAmount.Value = dTotalInicialDoc
                    FieldX = FazItemMoeda(2, "cbc:LineExtensionAmount", sMoeda, dTotalInicialDoc)
                    sbBuilder.Append(FieldX)

                    dTotalInicialDoc = CDec(Dr.GetValue(Dr.GetOrdinal("TotDoc"))) - CDec(Dr.GetValue(Dr.GetOrdinal("TotIva")))
                    oTotais.TaxExclusiveAmount = New TaxExclusiveAmountType()
                    oTotais.TaxExclusiveAmount.currencyID = sMoeda
                    oTotais.TaxExclusiveAmount.Value = dTotalInicialDoc
                    FieldX = FazItemMoeda(2, "cbc:TaxExclusiveAmount", sMoeda, dTotalInicialDoc)
                    sbBuilder.Append(FieldX)

                    dTotalInicialDoc = Dr.GetValue(Dr.GetOrdinal("TotDoc"))
                    oTotais.TaxInclusiveAmount = New TaxInclusiveAmountType()
                    oTotais.TaxInclusiveAmount.currencyID = sMoeda
                    oTotais.TaxInclusiveAmount.Value = dTotalInicialDoc
                    FieldX = FazItemMoeda(2, "cbc:TaxInclusiveAmount", sMoeda, dTotalInicialDoc)
                    sbBuilder.Append(FieldX)

                    dTotalInicialDoc = Dr.GetValue(Dr.GetOrdinal("TotDoc"))
                    oTotais.PayableAmount = New PayableAmountType
                    oTotais.PayableAmount.currencyID = sMoeda
                    oTotais.PayableAmount.Value = dTotalInicialDoc
                    FieldX = FazItemMoeda(2, "cbc:PayableAmount", sMoeda, dTotalInicialDoc)
                    sbBuilder.Append(FieldX)

                    FieldX = FazTag(1, "/cac:LegalMonetaryTotal")
                    sbBuilder.Append(FieldX)

                    ' The header reader must close before the line query runs on the same command
                    ' and connection; from here on only line rows are read.
                    Dr.Close()

                    ' OBTER linhas de Produto

                    sSql = " SELECT L.*, P.CodBarraProduto, P.RefProduto As CodigoProd, P.DescProduto AS DesignProd, ISNULL(T.SaftTipoDoc,-1) As TipoOrigem, " &
                     " RefProdCliente As VossaRef, DP.NumDocumento as NumDocRef, P.UnidProduto as UnidadeP, " &
                     " CASE WHEN LEN(RTRIM(LTRIM(ISNULL(TL.CodIIva,'')))) = 0  " &
                     " THEN CASE WHEN LEN(RTRIM(LTRIM(ISNULL(TD.CodATIIva,'')))) = 0 " &
                     " THEN ISNULL(TD.CodIIva,'') ELSE ISNULL(TD.CodATIIva,'') END   " &
                     " ELSE    CASE WHEN LEN(RTRIM(LTRIM(ISNULL(TL.CodATIIva,'')))) = 0        " &
                     " THEN ISNULL(TL.CodIIva,'') ELSE ISNULL(TL.CodATIIva,'')  END END AS CodIsencao,  " &
                     " CASE WHEN LEN(RTRIM(LTRIM(ISNULL(TL.DescIIva,'')))) = 0 " &
                     " THEN ISNULL(TD.DescIIva,'')  ELSE ISNULL(TL.DescIIva,'') END as MotivoIsencao " &
                     " FROM LinhaDocumento AS L (NOLOCK) " &
                     " INNER JOIN Documento AS D (NOLOCK) ON L.IdDocumento = D.IdDocumento " &
                     " LEFT JOIN Produto AS P (NOLOCK) ON L.IdProduto = P.IdProduto " &
                     " LEFT JOIN ProdutoLote AS PL (NOLOCK) ON L.IdLote = PL.IdLote " &
                     " LEFT JOIN Documento AS DP (NOLOCK) ON L.IdDocOrigem = DP.IdDocumento " &
                     " LEFT JOIN TipoDocumento AS T (NOLOCK) ON DP.IdTipoDoc = T.IdTipoDoc " &
                     " LEFT JOIN ProdutoCliente AS PE  ON ( L.IdProduto = PE.IdProduto AND PE.IdCliente = " & iIdEntidade.ToString & " ) " &
                     " LEFT JOIN TipoIvaIsencao AS TD (NOLOCK) ON D.CodIIvaDocumento = TD.CodIIva  " &
                     " LEFT JOIN TipoIvaIsencao AS TL (NOLOCK) ON L.CodIIvaLinhaDoc = TL.CodIIva  " &
                     " WHERE L.IdDocumento = " & m_DocID.ToString() & " AND ( L.Idproduto > 0 OR LEN(RTRIM(LTRIM(L.DesProduto))) > 0 ) " &
                     " ORDER BY L.NumLinhaDoc "

                    ' Line query in NumLinhaDoc order: product rows plus text-only rows with a
                    ' non-blank description. Per line, the exemption code prefers the line's own
                    ' entry over the document's and the AT code over the internal one, as in the
                    ' header subquery but without MAX; the reason takes the line's description,
                    ' otherwise the document's. iIdEntidade comes from the header row, so this
                    ' text must be built after that row was read.
                    MyCmd.CommandText = sSql
                    Dr = MyCmd.ExecuteReader()

                    Dim Auxlinha As String = ""

                    Dim BNota As Boolean = False
                    Dim LinhaNC As Integer = -1

                    Dim TotalMercadoriaAcumulada As Decimal = 0
                    Dim Quantidades As Decimal = 0
                    Dim PercentagemIva As Decimal = 0
                    Dim aValDesconto(5) As Decimal
                    Dim aValTotal(5) As Decimal

                    ' Credit-note lines live in this local array, grown one product row at a time;
                    ' LinhaNC is the index of the last one.
                    Dim oLinesNC() As InvoiceLineType1 = Nothing


                    ' Each row is either a product line, which creates an entry, or a text row,
                    ' which only adds to the pending note text in Auxlinha.
                    Do While Dr.Read
                        ' A positive IdProduto marks a product row; any other row is free text.
                        If CInt(Dr.GetValue(Dr.GetOrdinal("IdProduto"))) > 0 Then
                            '1 linha de produto
                            If m_Empresa.CIUSLine = 0 Then
                                ' CIUSLine 0 holds each product line back until the next product
                                ' row arrives, so text rows that follow a product join its note.
                                ' On the next product row the held line gets its final note and is
                                ' written, and the buffer restarts with the new row's description.
                                If LinhaNC >= 0 Then
                                    oLinesNC(LinhaNC).Note.Value = Auxlinha

                                    FieldX = LoadInfoLinhaNC(oLinesNC, LinhaNC)
                                    sbBuilder.Append(FieldX)

                                    BNota = False

                                    Auxlinha = ("" & Dr.GetValue(Dr.GetOrdinal("DesProduto"))).Replace(vbCr, "")
                                Else
                                    ' First product row: the buffer is set to its description,
                                    ' which replaces any text rows read before it.
                                    Auxlinha = ("" & Dr.GetValue(Dr.GetOrdinal("DesProduto"))).Replace(vbCr, "")

                                End If
                            Else
                                ' In any other mode the buffer may hold text rows read since the
                                ' last written line, and the description is appended after them
                                ' with a vbCr separator, so that preceding text leads the note.
                                If Auxlinha.Length > 0 Then
                                    Auxlinha = Auxlinha & vbCr & ("" & Dr.GetValue(Dr.GetOrdinal("DesProduto"))).Replace(vbCr, "")
                                Else
                                    Auxlinha = ("" & Dr.GetValue(Dr.GetOrdinal("DesProduto"))).Replace(vbCr, "")
                                End If
                            End If
                            LinhaNC += 1

                            ' Grows the array while keeping earlier lines, then creates the new
                            ' entry; in CIUSLine 0 the line before it has already been written by
                            ' this point.
                            ReDim Preserve oLinesNC(LinhaNC)
                            oLinesNC(LinhaNC) = New InvoiceLineType1
                            With oLinesNC(LinhaNC)
                                .ID = New IDType
                                ' The line number is padded to three digits, so 7 becomes "007",
                                ' while 1234 stays "1234".
                                .ID.Value = CInt("" & Dr.GetValue(Dr.GetOrdinal("NumLinhaDoc"))).ToString("000")
                                .Note = New NoteType()
                                .Note.Value = Auxlinha

                                ' Quantity, net amount and fallback price are read as text and
                                ' converted to Decimal on assignment.
                                Quantidades = "" & Dr.GetValue(Dr.GetOrdinal("QuantLinhaDoc"))
                                .InvoicedQuantity = New InvoicedQuantityType()
                                .InvoicedQuantity.Value = Quantidades
                                .InvoicedQuantity.unitCode = "" & Dr.GetValue(Dr.GetOrdinal("UnidLinhaDoc"))

                                ' LiquidoLinhaDoc, the line's net amount, becomes
                                ' LineExtensionAmount unchanged.
                                dTotalInicialDoc = "" & Dr.GetValue(Dr.GetOrdinal("LiquidoLinhaDoc"))

                                TotalMercadoriaAcumulada += dTotalInicialDoc
                                .LineExtensionAmount = New LineExtensionAmountType()
                                .LineExtensionAmount.currencyID = sMoeda
                                .LineExtensionAmount.Value = dTotalInicialDoc


                                ' Unit price is net amount over quantity, rounded to two places:
                                ' 10.00 for 3 units gives 3.33. Math.Round rounds halves to even,
                                ' so 2.345 gives 2.34. With zero or negative quantity the stored
                                ' PvpLinhaDoc is used, so no division by zero can happen.
                                If Quantidades > 0 Then
                                    dTotalInicialDoc = dTotalInicialDoc / Quantidades
                                    dTotalInicialDoc = Math.Round(dTotalInicialDoc, 2)
                                Else
                                    dTotalInicialDoc = "" & Dr.GetValue(Dr.GetOrdinal("PvpLinhaDoc"))
                                End If
                                .Price = New PriceType()
                                .Price.PriceAmount = New PriceAmountType()
                                .Price.PriceAmount.currencyID = sMoeda
                                .Price.PriceAmount.Value = dTotalInicialDoc

                                .Item = New ItemType1()
                                .Item.Name = New NameType1()
                                ' DesignProd is stored as the item name on the object, but
                                ' LoadInfoLinhaNC writes cbc:Name from the line note, not from
                                ' this value.
                                .Item.Name.Value = "" & Dr.GetValue(Dr.GetOrdinal("DesignProd"))

                                .Item.SellersItemIdentification = New ItemIdentificationType()
                                .Item.SellersItemIdentification.ID = New IDType()
                                .Item.SellersItemIdentification.ID.Value = "" & Dr.GetValue(Dr.GetOrdinal("RefProduto"))

                                'Percentagem de Iva
                                PercentagemIva = "" & Dr.GetValue(Dr.GetOrdinal("IvaLinhaDoc"))


                                .Item.ClassifiedTaxCategory = New TaxCategoryType1
                                .Item.ClassifiedTaxCategory.Percent = New PercentType1()
                                .Item.ClassifiedTaxCategory.Percent.Value = PercentagemIva
                                ' Zero-rate lines carry the line-level exemption code and reason,
                                ' which LoadInfoLinhaNC writes as two AdditionalItemProperty
                                ' entries; lines with any other rate leave both unset.
                                If PercentagemIva = 0 Then
                                    'obter a informação da isenção
                                    .Item.ClassifiedTaxCategory.TaxExemptionReasonCode = New TaxExemptionReasonCodeType()
                                    .Item.ClassifiedTaxCategory.TaxExemptionReasonCode.Value = "" & Dr.GetValue(Dr.GetOrdinal("CodIsencao"))

                                    .Item.ClassifiedTaxCategory.TaxExemptionReason = New TaxExemptionReasonType()
                                    .Item.ClassifiedTaxCategory.TaxExemptionReason.Value = "" & Dr.GetValue(Dr.GetOrdinal("MotivoIsencao"))
                                End If

                                .Item.ClassifiedTaxCategory.TaxScheme = New TaxSchemeType1()
                                .Item.ClassifiedTaxCategory.TaxScheme.ID = New IDType
                                .Item.ClassifiedTaxCategory.TaxScheme.ID.Value = sRefVat

                            End With

                            ' CIUSLine 1 writes each line as soon as it is built and clears the
                            ' buffer, so text rows read afterwards lead the next product's note
                            ' instead.
                            If m_Empresa.CIUSLine = 1 Then
                                FieldX = LoadInfoLinhaNC(oLinesNC, LinhaNC)
                                sbBuilder.Append(FieldX)

                                Auxlinha = ""
                                BNota = False
                            End If
                        Else
                            ' Text row: its description is appended after a vbCr separator, so
                            ' "Parafuso" followed by the text "Cor azul" gives "Parafuso" & vbCr &
                            ' "Cor azul", which LoadInfoLinhaNC later splits back into two notes.
                            BNota = True
                            sValor = "" & Dr.GetValue(Dr.GetOrdinal("DesProduto"))
                            sValor = sValor.Replace(vbCr, "")
                            Auxlinha = Auxlinha & vbCr & sValor
                        End If

                    Loop
                    ' Writes the line still held back in CIUSLine 0 mode, with any text rows read
                    ' after it.
                    If LinhaNC >= 0 And m_Empresa.CIUSLine = 0 Then
                        oLinesNC(LinhaNC).Note.Value = Auxlinha

                        FieldX = LoadInfoLinhaNC(oLinesNC, LinhaNC)
                        sbBuilder.Append(FieldX)
                    End If


                    ' Closing the line reader leaves the connection free for whatever the caller
                    ' runs next.
                    Dr.Close()

                    ' Closes the root after every line has been written.
                    FieldX = FazTag(0, "/CreditNote")
                    sbBuilder.Append(FieldX)

                    ' Only here does the document become visible through DadosXML.
                    m_DadosXML = sbBuilder.ToString

                Else
                    ' No header row: the key is set to -1, so a later load also finds nothing
                    ' until GetInfoDocumento runs again.
                    Dr.Close()
                    m_DocID = -1
                    LoadDocumentoNC = False
                    m_Mensagem = "Documento não existe"
                End If

            Catch ex As DataException
                ' The DataException branch reports "(D)"; every other exception type falls through
                ' to the generic branch below.
                LoadDocumentoNC = False
                m_Mensagem = "Dados Documento(D):" & ex.Message
                Dr.Close()
            Catch ex As Exception
                Dr.Close()
                LoadDocumentoNC = False
                ' An iTemPDF of 1 means the exception came between setting the flag and finishing
                ' the PDF read, so the message names a missing PDF; any other value gives the
                ' general data message.
                If iTemPDF = 1 Then
                    m_Mensagem = "Documento PDF não existe (F):" & ex.Message
                Else
                    m_Mensagem = "Dados Documento(G):" & ex.Message
                End If

            End Try

        End If


    End Function

    ''' <summary>
    ''' Builds the Invoice XML for m_DocID and also fills the caller's InvoiceType object with most
    ''' of what it writes. It follows the credit-note builder's order of e-mail, header row, then
    ''' line rows, but skips the origin-invoice lookup, adds DueDate, uses type code 380, writes the
    ''' order reference uncut and writes no PaymentTerms. Lines are stored in oDoc.InvoiceLine and
    ''' rendered by LoadInfoLinha. It returns True with DadosXML set only after a full success.
    ''' </summary>
    Public Function LoadDocumentoFT(ByRef oDoc As InvoiceType) As Boolean
        LoadDocumentoFT = True

        ' The same exemption subquery as in LoadDocumentoNC; changing one copy does not change the
        ' other.
        Dim sSQLIsenc As String = " SELECT A.ID, A.CodIsencao, B.DescIIva as DescIsencao " &
                 " FROM (  " &
                 "  SELECT Z.IdDocumento AS ID,   " &
                 "  MAX( CASE WHEN LEN(RTRIM(LTRIM(ISNULL(TL.CodIIva,'')))) = 0   " &
                 "  THEN CASE WHEN LEN(RTRIM(LTRIM(ISNULL(TD.CodATIIva,'')))) = 0  " &
                 "  THEN ISNULL(TD.CodIIva,'') ELSE ISNULL(TD.CodATIIva,'') END   " &
                 "  ELSE    " &
                 "  CASE WHEN LEN(RTRIM(LTRIM(ISNULL(TL.CodATIIva,'')))) = 0        " &
                 "  THEN ISNULL(TL.CodIIva,'') ELSE ISNULL(TL.CodATIIva,'')  END END) AS CodIsencao   " &
                 " FROM Documento as Z   " &
                 " INNER JOIN LinhaDocumento AS W On Z.IdDocumento = W.IdDocumento   " &
                 " LEFT JOIN TipoIvaIsencao AS TD ON Z.CodIIVaDocumento = TD.CodIIva   " &
                 " LEFT JOIN TipoIvaIsencao AS TL ON W.CodIIVaLinhaDoc = TL.CodIIva   " &
                 " WHERE Z.IdDocumento = " & m_DocID.ToString & " AND ( Z.Iva1 = 0  or Z.Iva2 = 0  or Z.Iva3 = 0  or Z.Iva4 = 0 )   " &
                 " AND W.Idproduto > 0 AND W.IvaLinhaDoc =0   " &
                 " GROUP BY Z.IdDocumento   " &
                 " ) AS A   " &
                 " LEFT JOIN TipoIvaIsencao AS B ON A.CodIsencao= B.CodIIva "

        ' The same header query as in the credit-note builder, plus the type's IdTipoContacto as
        ' ContactoTipoID.
        Dim sSql As String = "SELECT TOP 1 D.*, E.ExtIdEntidade, T.SaftTipoDoc, T.SerieTipoDoc, " &
                 " ISNULL(L.EANEntrega,'') AS EANEntrega, " &
                 " ISNULL(L.NomeEntrega,'') AS NomeE, " &
                 " ISNULL(DC.Morada,'') AS MoradaE, ISNULL(DC.Localidade,'') AS LocalidadeE, " &
                 " ISNULL(DC.CPostal,'') AS CPostalE, ISNULL(DC.Pais,'') AS PaisE, ISNULL(L.IdEntrega,-1) AS ComEntrega, " &
                 " CASE WHEN ISNULL(P.CodPais,'') = '' THEN 'PT' ELSE " &
                 " CASE WHEN ISNULL(P.IsoPais,'') = '' THEN P.Codpais ELSE P.IsoPais END END AS CodigoPais, " &
                 " ISNULl(I.CodIsencao,'') AS CodIsencaoIva, ISNULl(I.DescIsencao,'') AS DescIsencaoIva, " &
                 " T.IdTipoContacto AS ContactoTipoID " &
                 " FROM Documento AS D (nolock) " &
                 " INNER JOIN Cliente AS E (nolock) ON D.IdEntidade = E.IdEntidade " &
                 " INNER JOIN TipoDocumento AS T (nolock) ON D.IdTipoDoc = T.IdTipoDoc " &
                 " LEFT JOIN DocumentoCarga AS DC (nolock) ON ( D.IdDocumento = DC.IdDocumento " &
                 " AND DC.Tipo = 1 ) " &
                 " LEFT JOIN LocalEntrega AS L (nolock) ON ( DC.CPostal = SUBSTRING(L.CPostalEntrega + '00000000',1,8)  " &
                 " AND ActivoEntrega = 1 " &
                 " AND D.IdEntidade = L.IdEntidade " &
                 " AND D.TipoDestDocumento = L.TipoEntEntrega ) " &
                 " LEFT JOIN Paises AS P ON D.CodPaisDocumento = P.CodPais " &
                 " LEFT JOIN ( " & sSQLIsenc & ") AS I ON D.IdDocumento = I.ID " &
                 " WHERE D.IdDocumento = " & m_DocID.ToString


        Dim MyCmd As New SqlCommand(sSql, m_Conn)
        Dim Dr As SqlDataReader = Nothing

        Dim sValor As String = ""

        Dim dTotalInicialDoc As Decimal

        Dim dDatadoDoc As Date = Now

        Dim iIdEntidade As Integer = -1
        Dim oNotas As New GetNotas()

        Dim k As Integer = 0
        Dim iTemPDF As Integer = -1

        Dim sSigla As String = ""

        Dim sMoeda As String = "EUR"
        Dim sRefVat As String = "VAT"

        m_NumeroTxt = ""

        Dim sCodIva As String

        Dim bFacturado As Integer

        Dim sbBuilder As New StringBuilder()

        m_DadosXML = ""

        Dim sEMail As String = ""
        ' Best-effort billing e-mail, as in the credit-note builder: errors leave sEMail empty
        ' without failing the invoice.
        Try
            'Obter EMAIL de contacto Faturação
            Dim sAuxSQL As String
            sAuxSQL = "SELECT MAX( CASE WHEN LEN(RTRIM(LTRIM(Email2))) = 0 THEN EMAIL1 ELSE EMAIL2 END) AS EMAIL " &
                    " FROM ( " &
                    "  select ISNULL(E.Emailentidade,'') AS Email1, ISNULL(CE.EmailContacto,'') AS Email2  " &
                    "   FROM Documento As D (nolock) " &
                    " INNER JOIN TipoDocumento AS T (nolock) ON D.IdTipoDoc = T.IdTipoDoc " &
                    " INNER JOIN Cliente AS E ON D.IdEntidade = E.IdEntidade  " &
                    " LEFT JOIN ClienteContacto AS CE (nolock) ON ( D.IdEntidade = CE.IdEntidade AND T.IdTipoContacto = CE.IdTipoContacto ) " &
                    " where d.iddocumento = " & m_DocID.ToString &
                    " ) AS X"
            sEMail = ""

            With MyCmd
                .CommandType = CommandType.Text
                .CommandText = sAuxSQL
                .Connection = m_Conn
            End With

            Dr = MyCmd.ExecuteReader()
            If Dr.Read Then
                sEMail = Dr.GetValue(Dr.GetOrdinal("EMAIL"))
            End If
            Dr.Close()

        Catch ex As Exception
            sEMail = ""
        End Try

        ' The header query runs straight after the e-mail lookup; only an SqlException from it
        ' stops the build here.
        Try
            MyCmd.CommandType = CommandType.Text
            MyCmd.CommandText = sSql
            MyCmd.Connection = m_Conn

            Dr = MyCmd.ExecuteReader()
        Catch ex As SqlException
            LoadDocumentoFT = False
            m_Mensagem = "Obter Documento:" & ex.Message
        End Try

        Dim sBuilder As String

        sBuilder = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbNewLine &
                   "<Invoice" & vbNewLine &
                   "       xmlns = ""urn:oasis:names:specification:ubl:schema:xsd:Invoice-2""" & vbNewLine &
                   "       xmlns:cbc = ""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2""" & vbNewLine &
                   "       xmlns:cac=""urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"">" & vbNewLine

        sbBuilder.Append(sBuilder)

        If LoadDocumentoFT Then
            Try
                ' One header row drives all header, party, delivery, tax and total output; with no
                ' row the document is reported as not existing.
                If Dr.Read Then

                    Dim FieldX As String

                    ' Header elements are written to the XML and stored on oDoc in the same step,
                    ' so the object and the text carry the same values.
                    With oDoc
                        'Cod CustomandID
                        .CustomizationID = New CustomizationIDType
                        .CustomizationID.Value = "urn:cen.eu:en16931:2017#compliant#urn:feap.gov.pt:CIUS-PT:2.1.2."
                        FieldX = FazItem(1, "cbc:CustomizationID", .CustomizationID.Value)
                        sbBuilder.Append(FieldX)

                        'Codigo Origem Cliente
                        .ID = New IDType
                        ' The customer key is kept for the ProdutoCliente join in the line query.
                        iIdEntidade = Dr.GetValue(Dr.GetOrdinal("IdEntidade"))

                        'ID (Numero)
                        .ID.Value = Dr.GetValue(Dr.GetOrdinal("SAFT_TxtNo"))
                        FieldX = FazItem(1, "cbc:ID", .ID.Value)
                        sbBuilder.Append(FieldX)

                        'Data do Documento
                        sValor = "" & Dr.GetValue(Dr.GetOrdinal("DataEmiDocumento"))

                        .IssueDate = New IssueDateType
                        ' The object gets CVTextoData's result, while the XML gets the column text
                        ' unchanged.
                        .IssueDate.Value = CVTextoData(sValor)
                        FieldX = FazItem(1, "cbc:IssueDate", sValor)
                        sbBuilder.Append(FieldX)

                        'Data de Vencimento
                        sValor = "" & Dr.GetValue(Dr.GetOrdinal("DataVencDocumento"))

                        ' The due date follows the same pattern: CVTextoData for the object, the
                        ' column text for the XML.
                        .DueDate = New DueDateType
                        .DueDate.Value = CVTextoData(sValor)

                        FieldX = FazItem(1, "cbc:DueDate", sValor)
                        sbBuilder.Append(FieldX)

                        'Codigo do Tipo Documento
                        .InvoiceTypeCode = New InvoiceTypeCodeType
                        ' Fixed type code for every invoice; the credit-note builder uses 381.
                        .InvoiceTypeCode.Value = "380"
                        FieldX = FazItem(1, "cbc:InvoiceTypeCode", .InvoiceTypeCode.Value)
                        sbBuilder.Append(FieldX)

                        ' The three fixed notes fill indexes 0 to 2; observation notes, if any,
                        ' are appended from index 3.
                        .Note = New NoteType(2) {}
                        'obter o ATAssinatura
                        sSigla = Dr.GetValue(Dr.GetOrdinal("SAFT_Assinatura"))
                        ' Same four-character code as in the credit note: characters 0, 10, 20 and
                        ' 30 of the signature, or "????" when it is shorter than 31.
                        If sSigla.Length < 31 Then
                            sSigla = "????"
                        Else
                            sSigla = sSigla.Substring(0, 1) & sSigla.Substring(10, 1) & sSigla.Substring(20, 1) & sSigla.Substring(30, 1)
                        End If
                        .Note(0) = New NoteType
                        .Note(0).Value = "#NUMBER@ATCERTIFIEDPROGRAM#0047/AT#"
                        FieldX = FazItem(1, "cbc:Note", .Note(0).Value)
                        sbBuilder.Append(FieldX)

                        .Note(1) = New NoteType
                        .Note(1).Value = "#HASHCODE@ATCERTIFIEDPROGRAM#" & sSigla & "#"
                        FieldX = FazItem(1, "cbc:Note", .Note(1).Value)
                        sbBuilder.Append(FieldX)

                        .Note(2) = New NoteType
                        .Note(2).Value = "#DESCRIPTION@ATCERTIFIEDPROGRAM#" & sSigla & "-Processado por programa certificado n.0047/AT.#"
                        FieldX = FazItem(1, "cbc:Note", .Note(2).Value)
                        sbBuilder.Append(FieldX)

                        'Existe alguma Observação no Documento
                        sValor = "" & Dr.GetValue(Dr.GetOrdinal("ObsDoc"))
                        sValor = sValor.Trim
                        If sValor.Length > 0 Then
                            sValor = sValor.Replace(vbNewLine, "|")
                            Dim sObsAux() As String
                            sObsAux = sValor.Split("|")
                            ' Extends the note array to hold every observation piece after the
                            ' three fixed ones: two pieces give UBound 1 and an array of indexes 0
                            ' to 4.
                            ReDim Preserve .Note(3 + UBound(sObsAux))
                            For k = 3 To 3 + UBound(sObsAux)
                                .Note(k) = New NoteType
                                sValor = sObsAux(k - 3)
                                If sValor.Length > 500 Then
                                    sValor = sValor.Substring(0, 500)
                                End If

                                .Note(k).Value = sValor
                                FieldX = FazItem(1, "cbc:Note", .Note(k).Value)
                                sbBuilder.Append(FieldX)
                            Next

                        End If

                        'Cod Moeda
                        .DocumentCurrencyCode = New DocumentCurrencyCodeType()
                        .DocumentCurrencyCode.Value = sMoeda
                        FieldX = FazItem(1, "cbc:DocumentCurrencyCode", .DocumentCurrencyCode.Value)
                        sbBuilder.Append(FieldX)

                        'Obter a referencia do documento de origem
                        bFacturado = CInt(Dr.GetValue(Dr.GetOrdinal("Facturado")))

                        'Referencia de Encomenda
                        Dim sEncomenda As String
                        ' Unlike the credit note, the order reference is written at its full
                        ' length.
                        sEncomenda = Dr.GetValue(Dr.GetOrdinal("RefExtDocumento"))
                        If sEncomenda.Length > 0 Then
                            FieldX = FazTag(1, "cac:OrderReference")
                            sbBuilder.Append(FieldX)

                            FieldX = FazItem(2, "cbc:ID", sEncomenda)
                            sbBuilder.Append(FieldX)

                            FieldX = FazTag(1, "/cac:OrderReference")
                            sbBuilder.Append(FieldX)
                        End If

                        'Obter o ATCUD
                        sSigla = Dr.GetValue(Dr.GetOrdinal("ATCUD"))
                        ' The ATCUD reference is written to the XML only;
                        ' oDoc.AdditionalDocumentReference is later sized for the PDF entry alone.
                        If sSigla.Length > 0 Then
                            FieldX = FazTag(1, "cac:AdditionalDocumentReference")
                            sbBuilder.Append(FieldX)

                            FieldX = FazItemSchemed(2, "cbc:ID", "ANG", sSigla)
                            sbBuilder.Append(FieldX)

                            FieldX = FazTag(1, "/cac:AdditionalDocumentReference")
                            sbBuilder.Append(FieldX)
                        End If

                        If m_Empresa.FilePDFExiste Then
                            FieldX = FazTag(1, "cac:AdditionalDocumentReference")
                            sbBuilder.Append(FieldX)

                            ' Replaces any references already on oDoc with a single entry for the
                            ' PDF.
                            ReDim .AdditionalDocumentReference(0)
                            .AdditionalDocumentReference(0) = New DocumentReferenceType
                            With .AdditionalDocumentReference(0)
                                .ID = New IDType
                                .ID.Value = "DOC" & m_Empresa.DocID.ToString("0000000000")
                                FieldX = FazItem(2, "cbc:ID", .ID.Value)
                                sbBuilder.Append(FieldX)

                                ReDim .DocumentDescription(0)
                                .DocumentDescription(0) = New DocumentDescriptionType
                                .DocumentDescription(0).Value = "Versão PDF do documento"
                                FieldX = FazItem(2, "cbc:DocumentDescription", .DocumentDescription(0).Value)
                                sbBuilder.Append(FieldX)

                                iTemPDF = 1

                                ' A missing file makes GetBytesOfFile return Nothing and the
                                ' Base64 call throw, which is reported as a missing PDF because
                                ' iTemPDF is still 1.
                                Dim binary() As Byte = GetBytesOfFile(m_Empresa.FilePDF)
                                Dim sStringResultado As String = Convert.ToBase64String(binary)

                                iTemPDF = 0

                                FieldX = FazTag(1, "cac:Attachment")
                                sbBuilder.Append(FieldX)

                                ' Unlike in the credit note, the attachment and its bytes stay on
                                ' oDoc after the call.
                                .Attachment = New AttachmentType()
                                .Attachment.EmbeddedDocumentBinaryObject = New EmbeddedDocumentBinaryObjectType()
                                With .Attachment.EmbeddedDocumentBinaryObject
                                    .filename = GetBaseNameFile(m_Empresa.FilePDF)
                                    .mimeCode = "application/pdf"
                                    .Value = binary

                                    FieldX = FazItemMimeCode(2, "cbc:EmbeddedDocumentBinaryObject", .mimeCode, .filename, sStringResultado)
                                    sbBuilder.Append(FieldX)
                                End With

                                FieldX = FazTag(1, "/cac:Attachment")
                                sbBuilder.Append(FieldX)

                            End With

                            FieldX = FazTag(1, "/cac:AdditionalDocumentReference")
                            sbBuilder.Append(FieldX)

                        End If

                        '############################################################################################
                        '  DADOS DO FORNECEDOR
                        '############################################################################################
                        .AccountingSupplierParty = New SupplierPartyType1
                        ' Supplier data goes to oDoc.AccountingSupplierParty; as in the credit
                        ' note, the eSPap ID is stored on the object but no element is written for
                        ' it.
                        FieldX = FazTag(1, "cac:AccountingSupplierParty")

                        sbBuilder.Append(FieldX)
                        With .AccountingSupplierParty
                            If m_Empresa.eSPapOK Then
                                .CustomerAssignedAccountID = New CustomerAssignedAccountIDType()
                                .CustomerAssignedAccountID.Value = m_Empresa.eSPapID
                            End If

                            .Party = New PartySupplierType
                            FieldX = FazTag(2, "cac:Party")
                            sbBuilder.Append(FieldX)

                            .Party.PartyName = New PartyNameType()
                            FieldX = FazTag(3, "cac:PartyName")
                            sbBuilder.Append(FieldX)

                            .Party.PartyName.Name = New NameType1()
                            .Party.PartyName.Name.Value = m_Empresa.Empresa
                            FieldX = FazItem(4, "cbc:Name", .Party.PartyName.Name.Value)
                            sbBuilder.Append(FieldX)

                            FieldX = FazTag(3, "/cac:PartyName")
                            sbBuilder.Append(FieldX)

                            .Party.PostalAddress = New AddressType1()
                            FieldX = FazTag(3, "cac:PostalAddress")
                            sbBuilder.Append(FieldX)

                            With .Party.PostalAddress
                                .StreetName = New StreetNameType()
                                .StreetName.Value = m_Empresa.Morada
                                FieldX = FazItem(4, "cbc:StreetName", .StreetName.Value)
                                sbBuilder.Append(FieldX)

                                .CityName = New CityNameType()
                                .CityName.Value = m_Empresa.Cidade
                                FieldX = FazItem(4, "cbc:CityName", .CityName.Value)
                                sbBuilder.Append(FieldX)

                                .PostalZone = New PostalZoneType()
                                .PostalZone.Value = m_Empresa.CPostal
                                FieldX = FazItem(4, "cbc:PostalZone", .PostalZone.Value)
                                sbBuilder.Append(FieldX)

                                .Country = New CountryType1()
                                FieldX = FazTag(4, "cac:Country")
                                sbBuilder.Append(FieldX)

                                .Country.IdentificationCode = New IdentificationCodeType()
                                .Country.IdentificationCode.Value = m_Empresa.Pais
                                FieldX = FazItem(5, "cbc:IdentificationCode", .Country.IdentificationCode.Value)
                                sbBuilder.Append(FieldX)

                                FieldX = FazTag(4, "/cac:Country")
                                sbBuilder.Append(FieldX)
                            End With
                            FieldX = FazTag(3, "/cac:PostalAddress")
                            sbBuilder.Append(FieldX)

                            .Party.PartyTaxScheme = New PartyTaxSchemeType1()
                            FieldX = FazTag(3, "cac:PartyTaxScheme")
                            sbBuilder.Append(FieldX)

                            With .Party.PartyTaxScheme
                                .CompanyID = New CompanyIDType() ' - Nº contribuinte com o País
                                ' The company VAT ID is the country code followed by the NIF, as
                                ' in the credit note.
                                .CompanyID.Value = m_Empresa.Pais & m_Empresa.NIF
                                FieldX = FazItem(4, "cbc:CompanyID", .CompanyID.Value)
                                sbBuilder.Append(FieldX)

                                .TaxScheme = New TaxSchemeType1()
                                FieldX = FazTag(4, "cac:TaxScheme")
                                sbBuilder.Append(FieldX)

                                .TaxScheme.ID = New IDType
                                .TaxScheme.ID.Value = sRefVat
                                FieldX = FazItem(5, "cbc:ID", .TaxScheme.ID.Value)
                                sbBuilder.Append(FieldX)

                                FieldX = FazTag(4, "/cac:TaxScheme")
                                sbBuilder.Append(FieldX)

                            End With
                            FieldX = FazTag(3, "/cac:PartyTaxScheme")
                            sbBuilder.Append(FieldX)

                            FieldX = FazTag(3, "cac:PartyLegalEntity")
                            sbBuilder.Append(FieldX)
                            FieldX = FazItem(4, "cbc:RegistrationName", m_Empresa.Empresa)
                            sbBuilder.Append(FieldX)

                            ' CompanyID is written only when CSNumero is non-empty; a positive
                            ' CSocial alone creates an empty legal-entity object.
                            If (m_Empresa.CSNumero.Length > 0 Or m_Empresa.CSocial > 0) Then
                                .Party.PartyLegalEntity = New PartyLegalEntityType
                                With .Party.PartyLegalEntity
                                    If m_Empresa.CSNumero.Length > 0 Then
                                        .CompanyID = New CompanyIDType()
                                        .CompanyID.Value = m_Empresa.CSNumero
                                        FieldX = FazItem(4, "cbc:CompanyID", .CompanyID.Value)
                                        sbBuilder.Append(FieldX)
                                    End If

                                End With

                            End If


                            FieldX = FazTag(3, "/cac:PartyLegalEntity")
                            sbBuilder.Append(FieldX)

                            'ContactType   1 para 0..1
                            If m_Empresa.Telefone.Length > 0 Or m_Empresa.Email.Length > 0 Then
                                ' Contact appears only when a phone or an e-mail exists, with each
                                ' child written only when its value is non-empty.
                                .Party.Contact = New ContactType()
                                FieldX = FazTag(3, "cac:Contact")
                                sbBuilder.Append(FieldX)
                                If m_Empresa.Telefone.Length > 0 Then
                                    'Telefone   1 para 0..1
                                    .Party.Contact.Telephone = New TelephoneType
                                    .Party.Contact.Telephone.Value = m_Empresa.Telefone
                                    FieldX = FazItem(4, "cbc:Telephone", .Party.Contact.Telephone.Value)
                                    sbBuilder.Append(FieldX)

                                End If

                                If m_Empresa.Email.Length > 0 Then
                                    'EMail  1 para 0..1
                                    .Party.Contact.ElectronicMail = New ElectronicMailType
                                    .Party.Contact.ElectronicMail.Value = m_Empresa.Email
                                    FieldX = FazItem(4, "cbc:ElectronicMail", .Party.Contact.ElectronicMail.Value)
                                    sbBuilder.Append(FieldX)

                                End If
                                FieldX = FazTag(3, "/cac:Contact")
                                sbBuilder.Append(FieldX)

                            End If

                        End With

                        ' These closing tags follow End With but close the supplier Party and
                        ' AccountingSupplierParty opened above.
                        FieldX = FazTag(2, "/cac:Party")
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(1, "/cac:AccountingSupplierParty")
                        sbBuilder.Append(FieldX)


                    End With

                    '############################################################################################
                    '  DADOS DO CLIENTE
                    '############################################################################################
                    With oDoc

                        ' Customer party, from the header row's client columns, stored on
                        ' oDoc.AccountingCustomerParty.
                        .AccountingCustomerParty = New ASSupplierType
                        FieldX = FazTag(1, "cac:AccountingCustomerParty")
                        sbBuilder.Append(FieldX)

                        With .AccountingCustomerParty
                            .Party = New ASPartySupplierType

                            FieldX = FazTag(2, "cac:Party")
                            sbBuilder.Append(FieldX)

                            ' The endpoint uses the e-mail lookup's result and is written even
                            ' when that result is empty.
                            FieldX = FazItemSchemed(3, "cbc:EndpointID", "EMAIL", sEMail)
                            sbBuilder.Append(FieldX)

                            .Party.PartyName = New PartyNameType()
                            FieldX = FazTag(3, "cac:PartyName")
                            sbBuilder.Append(FieldX)

                            .Party.PartyName.Name = New NameType1()
                            .Party.PartyName.Name.Value = Dr.GetValue(Dr.GetOrdinal("NomeCliente"))
                            FieldX = FazItem(4, "cbc:Name", .Party.PartyName.Name.Value)
                            sbBuilder.Append(FieldX)

                            FieldX = FazTag(3, "/cac:PartyName")
                            sbBuilder.Append(FieldX)

                            .Party.PostalAddress = New AddressType()
                            FieldX = FazTag(3, "cac:PostalAddress")
                            sbBuilder.Append(FieldX)

                            .Party.PostalAddress.StreetName = New StreetNameType()
                            .Party.PostalAddress.StreetName.Value = Dr.GetValue(Dr.GetOrdinal("MoradaCliente"))
                            FieldX = FazItem(4, "cbc:StreetName", .Party.PostalAddress.StreetName.Value)
                            sbBuilder.Append(FieldX)

                            .Party.PostalAddress.PostalZone = New PostalZoneType()
                            .Party.PostalAddress.PostalZone.Value = Dr.GetValue(Dr.GetOrdinal("CPostalCliente"))
                            FieldX = FazItem(4, "cbc:PostalZone", .Party.PostalAddress.PostalZone.Value)
                            sbBuilder.Append(FieldX)

                            .Party.PostalAddress.Country = New CountryType()
                            FieldX = FazTag(4, "cac:Country")
                            sbBuilder.Append(FieldX)

                            .Party.PostalAddress.Country.IdentificationCode = New IdentificationCodeType()
                            .Party.PostalAddress.Country.IdentificationCode.Value = Dr.GetValue(Dr.GetOrdinal("CodigoPais")) 'ISO 3166
                            FieldX = FazItem(5, "cbc:IdentificationCode", .Party.PostalAddress.Country.IdentificationCode.Value)
                            sbBuilder.Append(FieldX)

                            FieldX = FazTag(4, "/cac:Country")
                            sbBuilder.Append(FieldX)

                            FieldX = FazTag(3, "/cac:PostalAddress")
                            sbBuilder.Append(FieldX)

                            .Party.PartyTaxScheme = New PartyTaxSchemeType1()
                            FieldX = FazTag(3, "cac:PartyTaxScheme")
                            sbBuilder.Append(FieldX)

                            .Party.PartyTaxScheme.CompanyID = New CompanyIDType()
                            ' Customer VAT ID: country code plus the taxpayer number without
                            ' spaces or dots, as in the credit note.
                            .Party.PartyTaxScheme.CompanyID.Value = CStr(Dr.GetValue(Dr.GetOrdinal("CodigoPais"))) & CStr(Dr.GetValue(Dr.GetOrdinal("NContribuinteCliente"))).Replace(" ", "").Replace(".", "")
                            FieldX = FazItem(4, "cbc:CompanyID", .Party.PartyTaxScheme.CompanyID.Value)
                            sbBuilder.Append(FieldX)

                            .Party.PartyTaxScheme.TaxScheme = New TaxSchemeType1()
                            FieldX = FazTag(4, "cac:TaxScheme")
                            sbBuilder.Append(FieldX)

                            .Party.PartyTaxScheme.TaxScheme.ID = New IDType
                            .Party.PartyTaxScheme.TaxScheme.ID.Value = sRefVat
                            FieldX = FazItem(5, "cbc:ID", .Party.PartyTaxScheme.TaxScheme.ID.Value)
                            sbBuilder.Append(FieldX)

                            FieldX = FazTag(4, "/cac:TaxScheme")
                            sbBuilder.Append(FieldX)

                            FieldX = FazTag(3, "/cac:PartyTaxScheme")
                            sbBuilder.Append(FieldX)

                            FieldX = FazTag(3, "cac:PartyLegalEntity")
                            sbBuilder.Append(FieldX)
                            FieldX = FazItem(4, "cbc:RegistrationName", .Party.PartyName.Name.Value)
                            sbBuilder.Append(FieldX)

                            FieldX = FazTag(3, "/cac:PartyLegalEntity")
                            sbBuilder.Append(FieldX)

                            FieldX = FazTag(2, "/cac:Party")
                            sbBuilder.Append(FieldX)

                        End With

                        FieldX = FazTag(1, "/cac:AccountingCustomerParty")
                        sbBuilder.Append(FieldX)

                        '############################################################################################
                        '  LOCAL ENTREGA
                        '############################################################################################'
                        ReDim .Delivery(0)
                        ' Delivery always has exactly one element; its date, source choice and
                        ' placeholders follow the credit-note rules.
                        .Delivery(0) = New DeliveryType1()
                        FieldX = FazTag(1, "cac:Delivery")
                        sbBuilder.Append(FieldX)

                        sValor = "" & Dr.GetValue(Dr.GetOrdinal("DataDescarga"))
                        .Delivery(0).ActualDeliveryDate = New ActualDeliveryDateType()
                        ' An empty or unparsable unloading date makes CDate throw and fails the
                        ' invoice with the (G) message.
                        .Delivery(0).ActualDeliveryDate.Value = CDate(sValor)
                        FieldX = FazItem(2, "cbc:ActualDeliveryDate", sValor)
                        sbBuilder.Append(FieldX)


                        ' These values come from the matched delivery location when ComEntrega is
                        ' above 0, otherwise from LocalDescarga and the client's address and
                        ' country.
                        Dim sLocal As String = ""
                        Dim sMorada As String = ""
                        Dim sLocalidade As String = ""
                        Dim sCPostal As String = ""
                        Dim sPais As String = ""


                        'Obter dados da descarga
                        If CInt("" & Dr.GetValue(Dr.GetOrdinal("ComEntrega"))) > 0 Then
                            'Há dados da entrega
                            sLocal = "" & Dr.GetValue(Dr.GetOrdinal("NomeE"))
                            sMorada = "" & Dr.GetValue(Dr.GetOrdinal("MoradaE"))
                            sLocalidade = "" & Dr.GetValue(Dr.GetOrdinal("LocalidadeE"))
                            sCPostal = "" & Dr.GetValue(Dr.GetOrdinal("CPostalE"))
                            sPais = "" & Dr.GetValue(Dr.GetOrdinal("PaisE"))
                        Else
                            sLocal = "" & Dr.GetValue(Dr.GetOrdinal("LocalDescarga"))
                            sMorada = "" & Dr.GetValue(Dr.GetOrdinal("MoradaCliente"))
                            sLocalidade = "" & Dr.GetValue(Dr.GetOrdinal("LocalidadeCliente"))
                            sCPostal = "" & Dr.GetValue(Dr.GetOrdinal("CPostalCliente"))
                            sPais = "" & Dr.GetValue(Dr.GetOrdinal("CodigoPais"))
                        End If
                        ' Blank street, city or postal code get a placeholder text.
                        If sMorada.Trim.Length = 0 Then
                            sMorada = "«Não indicada»"
                        End If
                        If sLocalidade.Trim.Length = 0 Then
                            sLocalidade = "«Não indicada»"
                        End If
                        If sCPostal.Trim.Length = 0 Then
                            sCPostal = "«Não indicado»"
                        End If


                        .Delivery(0).DeliveryLocation = New LocationType1()
                        FieldX = FazTag(2, "cac:DeliveryLocation")
                        sbBuilder.Append(FieldX)

                        ' Any non-empty location name becomes the location ID, through the
                        ' Integer-to-Boolean conversion of Length.
                        If sLocal.Length Then
                            .Delivery(0).DeliveryLocation.ID = New IDType()
                            .Delivery(0).DeliveryLocation.ID.Value = sLocal
                            FieldX = FazItem(2, "cbc:ID", .Delivery(0).DeliveryLocation.ID.Value)
                            sbBuilder.Append(FieldX)
                        End If

                        .Delivery(0).DeliveryLocation.Address = New AddressType()
                        FieldX = FazTag(3, "cac:Address")
                        sbBuilder.Append(FieldX)

                        With .Delivery(0).DeliveryLocation.Address
                            .StreetName = New StreetNameType()
                            .StreetName.Value = sMorada
                            FieldX = FazItem(4, "cbc:StreetName", .StreetName.Value)
                            sbBuilder.Append(FieldX)

                            .CityName = New CityNameType()
                            .CityName.Value = sLocalidade
                            FieldX = FazItem(4, "cbc:CityName", .CityName.Value)
                            sbBuilder.Append(FieldX)

                            .PostalZone = New PostalZoneType()
                            .PostalZone.Value = sCPostal
                            FieldX = FazItem(4, "cbc:PostalZone", .PostalZone.Value)
                            sbBuilder.Append(FieldX)

                            .Country = New CountryType()
                            FieldX = FazTag(4, "cac:Country")
                            sbBuilder.Append(FieldX)

                            .Country.IdentificationCode = New IdentificationCodeType()
                            .Country.IdentificationCode.Value = sPais
                            FieldX = FazItem(5, "cbc:IdentificationCode", .Country.IdentificationCode.Value)
                            sbBuilder.Append(FieldX)

                            FieldX = FazTag(4, "/cac:Country")
                            sbBuilder.Append(FieldX)
                        End With

                        FieldX = FazTag(3, "/cac:Address")
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(2, "/cac:DeliveryLocation")
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(1, "/cac:Delivery")
                        sbBuilder.Append(FieldX)

                        '############################################################################################
                        '  TOTAIS DO DOCUMENTO
                        '############################################################################################'
                        .TaxTotal = New TaxTotalType1()
                        ' The tax total and the four rate slots follow the credit-note logic, with
                        ' the subtotals stored in oDoc.TaxTotal.TaxSubtotal.
                        FieldX = FazTag(1, "cac:TaxTotal")
                        sbBuilder.Append(FieldX)

                        '  TaxAmountType
                        .TaxTotal.TaxAmount = New TaxAmountType()
                        .TaxTotal.TaxAmount.currencyID = sMoeda
                        .TaxTotal.TaxAmount.Value = Dr.GetValue(Dr.GetOrdinal("TotIva"))
                        FieldX = FazItemMoeda(2, "cbc:TaxAmount", .TaxTotal.TaxAmount.currencyID, .TaxTotal.TaxAmount.Value)
                        sbBuilder.Append(FieldX)

                        Dim TaxSubTotalCount As Integer = -1
                        Dim dValTributavel As Decimal = 0
                        Dim dValImposto As Decimal = 0
                        Dim dValIvaPerc As Decimal = 0
                        Dim iIva As Integer = 1
                        ' Slots with a negative rate are skipped; a zero rate yields an ISE
                        ' subtotal with the document's exemption code and reason.
                        Do While iIva <= 4
                            dValIvaPerc = Dr.GetValue(Dr.GetOrdinal("Iva" & iIva.ToString))
                            If dValIvaPerc >= 0 Then
                                'Cada taxa de Iva tem linha nova
                                dValTributavel = Dr.GetValue(Dr.GetOrdinal("IncIva" & iIva.ToString))
                                dValImposto = Dr.GetValue(Dr.GetOrdinal("ValIva" & iIva.ToString))

                                TaxSubTotalCount += 1

                                ' Grows the subtotal array by one for each used slot, keeping
                                ' earlier entries.
                                ReDim Preserve .TaxTotal.TaxSubtotal(TaxSubTotalCount)

                                .TaxTotal.TaxSubtotal(TaxSubTotalCount) = New TaxTotalTypeTaxSubtotal()

                                FieldX = FazTag(2, "cac:TaxSubtotal")
                                sbBuilder.Append(FieldX)

                                With .TaxTotal.TaxSubtotal(TaxSubTotalCount)
                                    .TaxableAmount = New TaxableAmountType()
                                    .TaxableAmount.currencyID = sMoeda
                                    .TaxableAmount.Value = dValTributavel
                                    FieldX = FazItemMoeda(3, "cbc:TaxableAmount", .TaxableAmount.currencyID, .TaxableAmount.Value)
                                    sbBuilder.Append(FieldX)

                                    .TaxAmount = New TaxAmountType()
                                    .TaxAmount.currencyID = sMoeda
                                    .TaxAmount.Value = dValImposto
                                    FieldX = FazItemMoeda(3, "cbc:TaxAmount", .TaxAmount.currencyID, .TaxAmount.Value)
                                    sbBuilder.Append(FieldX)

                                    .TaxCategory = New TaxTotalTypeTaxSubtotalTaxCategory()
                                    FieldX = FazTag(3, "cac:TaxCategory")
                                    sbBuilder.Append(FieldX)

                                    ' Same rate-to-category table as everywhere else in the class:
                                    ' 0 ISE, 23/21/20 NOR, 13/12/10 INT, 6/5/4 RED, anything else
                                    ' NOR.
                                    Select Case dValIvaPerc
                                        Case 0
                                            sCodIva = "ISE"
                                        Case 23, 21, 20
                                            sCodIva = "NOR"
                                        Case 13, 12, 10
                                            sCodIva = "INT"
                                        Case 6, 5, 4
                                            sCodIva = "RED"
                                        Case Else
                                            sCodIva = "NOR"
                                    End Select
                                    .TaxCategory.ID = New IDType()
                                    .TaxCategory.ID.Value = sCodIva
                                    FieldX = FazItem(4, "cbc:ID", .TaxCategory.ID.Value)
                                    sbBuilder.Append(FieldX)

                                    .TaxCategory.Percent = New PercentType1()
                                    .TaxCategory.Percent.Value = dValIvaPerc
                                    FieldX = FazItem(4, "cbc:Percent", .TaxCategory.Percent.Value.ToString("#0.00").Replace(",", "."))
                                    sbBuilder.Append(FieldX)

                                    ' The exemption pair from the header query is written for each
                                    ' zero-rate subtotal.
                                    If dValIvaPerc = 0 Then
                                        .TaxCategory.TaxExemptionReasonCode = New TaxExemptionReasonCodeType()
                                        .TaxCategory.TaxExemptionReasonCode.Value = Dr.GetValue(Dr.GetOrdinal("CodIsencaoIva"))
                                        FieldX = FazItem(4, "cbc:TaxExemptionReasonCode", .TaxCategory.TaxExemptionReasonCode.Value)
                                        sbBuilder.Append(FieldX)

                                        .TaxCategory.TaxExemptionReason = New TaxExemptionReasonType()
                                        .TaxCategory.TaxExemptionReason.Value = Dr.GetValue(Dr.GetOrdinal("DescIsencaoIva"))
                                        FieldX = FazItem(4, "cbc:TaxExemptionReason", .TaxCategory.TaxExemptionReason.Value)
                                        sbBuilder.Append(FieldX)
                                    End If

                                    .TaxCategory.TaxScheme = New TaxSchemeType1()
                                    FieldX = FazTag(4, "cac:TaxScheme")
                                    sbBuilder.Append(FieldX)

                                    .TaxCategory.TaxScheme.ID = New IDType
                                    .TaxCategory.TaxScheme.ID.Value = sRefVat
                                    FieldX = FazItem(5, "cbc:ID", .TaxCategory.TaxScheme.ID.Value)
                                    sbBuilder.Append(FieldX)

                                    FieldX = FazTag(4, "/cac:TaxScheme")
                                    sbBuilder.Append(FieldX)

                                    FieldX = FazTag(3, "/cac:TaxCategory")
                                    sbBuilder.Append(FieldX)

                                End With
                                FieldX = FazTag(2, "/cac:TaxSubtotal")
                                sbBuilder.Append(FieldX)
                            End If
                            iIva += 1
                        Loop

                        FieldX = FazTag(1, "/cac:TaxTotal")
                        sbBuilder.Append(FieldX)

                        .LegalMonetaryTotal = New MonetaryTotalType1()
                        FieldX = FazTag(1, "cac:LegalMonetaryTotal")
                        sbBuilder.Append(FieldX)

                        ' Net total is TotDoc minus TotIva, used for LineExtensionAmount and
                        ' TaxExclusiveAmount; TaxInclusiveAmount and PayableAmount below are both
                        ' TotDoc.
                        dTotalInicialDoc = CDec(Dr.GetValue(Dr.GetOrdinal("TotDoc"))) - CDec(Dr.GetValue(Dr.GetOrdinal("TotIva")))

                        .LegalMonetaryTotal.LineExtensionAmount = New LineExtensionAmountType()
                        .LegalMonetaryTotal.LineExtensionAmount.currencyID = sMoeda
                        .LegalMonetaryTotal.LineExtensionAmount.Value = dTotalInicialDoc
                        FieldX = FazItemMoeda(2, "cbc:LineExtensionAmount", sMoeda, dTotalInicialDoc)
                        sbBuilder.Append(FieldX)

                        dTotalInicialDoc = CDec(Dr.GetValue(Dr.GetOrdinal("TotDoc"))) - CDec(Dr.GetValue(Dr.GetOrdinal("TotIva")))
                        .LegalMonetaryTotal.TaxExclusiveAmount = New TaxExclusiveAmountType()
                        .LegalMonetaryTotal.TaxExclusiveAmount.currencyID = sMoeda
                        .LegalMonetaryTotal.TaxExclusiveAmount.Value = dTotalInicialDoc
                        FieldX = FazItemMoeda(2, "cbc:TaxExclusiveAmount", sMoeda, dTotalInicialDoc)
                        sbBuilder.Append(FieldX)

                        dTotalInicialDoc = Dr.GetValue(Dr.GetOrdinal("TotDoc"))
                        .LegalMonetaryTotal.TaxInclusiveAmount = New TaxInclusiveAmountType()
                        .LegalMonetaryTotal.TaxInclusiveAmount.currencyID = sMoeda
                        .LegalMonetaryTotal.TaxInclusiveAmount.Value = dTotalInicialDoc
                        FieldX = FazItemMoeda(2, "cbc:TaxInclusiveAmount", sMoeda, dTotalInicialDoc)
                        sbBuilder.Append(FieldX)

                        dTotalInicialDoc = Dr.GetValue(Dr.GetOrdinal("TotDoc"))
                        .LegalMonetaryTotal.PayableAmount = New PayableAmountType
                        .LegalMonetaryTotal.PayableAmount.currencyID = sMoeda
                        .LegalMonetaryTotal.PayableAmount.Value = dTotalInicialDoc
                        FieldX = FazItemMoeda(2, "cbc:PayableAmount", sMoeda, dTotalInicialDoc)
                        sbBuilder.Append(FieldX)

                        FieldX = FazTag(1, "/cac:LegalMonetaryTotal")
                        sbBuilder.Append(FieldX)

                    End With

                    ' The header reader must close before the line query reuses the command and
                    ' connection.
                    Dr.Close()

                    ' OBTER linhas de Produto

                    sSql = " SELECT L.*, P.CodBarraProduto, P.RefProduto As CodigoProd, P.DescProduto AS DesignProd, ISNULL(T.SaftTipoDoc,-1) As TipoOrigem, " &
                     " RefProdCliente As VossaRef, DP.NumDocumento as NumDocRef, P.UnidProduto as UnidadeP, " &
                     " CASE WHEN LEN(RTRIM(LTRIM(ISNULL(TL.CodIIva,'')))) = 0  " &
                     " THEN CASE WHEN LEN(RTRIM(LTRIM(ISNULL(TD.CodATIIva,'')))) = 0 " &
                     " THEN ISNULL(TD.CodIIva,'') ELSE ISNULL(TD.CodATIIva,'') END   " &
                     " ELSE    CASE WHEN LEN(RTRIM(LTRIM(ISNULL(TL.CodATIIva,'')))) = 0        " &
                     " THEN ISNULL(TL.CodIIva,'') ELSE ISNULL(TL.CodATIIva,'')  END END AS CodIsencao,  " &
                     " CASE WHEN LEN(RTRIM(LTRIM(ISNULL(TL.DescIIva,'')))) = 0 " &
                     " THEN ISNULL(TD.DescIIva,'')  ELSE ISNULL(TL.DescIIva,'') END as MotivoIsencao " &
                     " FROM LinhaDocumento AS L (NOLOCK) " &
                     " INNER JOIN Documento AS D (NOLOCK) ON L.IdDocumento = D.IdDocumento " &
                     " LEFT JOIN Produto AS P (NOLOCK) ON L.IdProduto = P.IdProduto " &
                     " LEFT JOIN ProdutoLote AS PL (NOLOCK) ON L.IdLote = PL.IdLote " &
                     " LEFT JOIN Documento AS DP (NOLOCK) ON L.IdDocOrigem = DP.IdDocumento " &
                     " LEFT JOIN TipoDocumento AS T (NOLOCK) ON DP.IdTipoDoc = T.IdTipoDoc " &
                     " LEFT JOIN ProdutoCliente AS PE  ON ( L.IdProduto = PE.IdProduto AND PE.IdCliente = " & iIdEntidade.ToString & " ) " &
                     " LEFT JOIN TipoIvaIsencao AS TD (NOLOCK) ON D.CodIIvaDocumento = TD.CodIIva  " &
                     " LEFT JOIN TipoIvaIsencao AS TL (NOLOCK) ON L.CodIIvaLinhaDoc = TL.CodIIva  " &
                     " WHERE L.IdDocumento = " & m_DocID.ToString() & " AND ( L.Idproduto > 0 OR LEN(RTRIM(LTRIM(L.DesProduto))) > 0 ) " &
                     " ORDER BY L.NumLinhaDoc "

                    ' Same line query as the credit note: product rows and non-blank text rows in
                    ' NumLinhaDoc order, joined to the customer chosen by iIdEntidade.
                    MyCmd.CommandText = sSql
                    Dr = MyCmd.ExecuteReader()

                    Dim Auxlinha As String = ""

                    Dim BNota As Boolean = False
                    Dim LinhaFT As Integer = -1

                    Dim TotalMercadoriaAcumulada As Decimal = 0
                    Dim Quantidades As Decimal = 0
                    Dim PercentagemIva As Decimal = 0
                    Dim aValDesconto(5) As Decimal
                    Dim aValTotal(5) As Decimal


                    ' Product rows create invoice lines; text rows only extend the pending note in
                    ' Auxlinha.
                    Do While Dr.Read
                        If CInt(Dr.GetValue(Dr.GetOrdinal("IdProduto"))) > 0 Then
                            '1 linha de produto
                            If m_Empresa.CIUSLine = 0 Then
                                ' CIUSLine 0 again holds back the last product line until the next
                                ' product row arrives, then writes it with its final note through
                                ' LoadInfoLinha.
                                If LinhaFT >= 0 Then
                                    oDoc.InvoiceLine(LinhaFT).Note.Value = Auxlinha

                                    FieldX = LoadInfoLinha(oDoc, LinhaFT)
                                    sbBuilder.Append(FieldX)

                                    BNota = False

                                    Auxlinha = ("" & Dr.GetValue(Dr.GetOrdinal("DesProduto"))).Replace(vbCr, "")
                                Else
                                    ' First product row: its description replaces any text rows
                                    ' read before it.
                                    Auxlinha = ("" & Dr.GetValue(Dr.GetOrdinal("DesProduto"))).Replace(vbCr, "")

                                End If
                            Else
                                ' In any other mode, text gathered since the last written line
                                ' comes first and the description follows after a vbCr.
                                If Auxlinha.Length > 0 Then
                                    Auxlinha = Auxlinha & vbCr & ("" & Dr.GetValue(Dr.GetOrdinal("DesProduto"))).Replace(vbCr, "")
                                Else
                                    Auxlinha = ("" & Dr.GetValue(Dr.GetOrdinal("DesProduto"))).Replace(vbCr, "")
                                End If
                            End If
                            LinhaFT += 1

                            ' Lines accumulate in the caller's oDoc.InvoiceLine, so after a
                            ' successful call the object holds every product line in the order
                            ' read.
                            ReDim Preserve oDoc.InvoiceLine(LinhaFT)
                            oDoc.InvoiceLine(LinhaFT) = New InvoiceLineType1
                            With oDoc.InvoiceLine(LinhaFT)
                                .ID = New IDType
                                ' Line number padded to three digits, for example 12 becomes
                                ' "012".
                                .ID.Value = CInt("" & Dr.GetValue(Dr.GetOrdinal("NumLinhaDoc"))).ToString("000")
                                .Note = New NoteType()
                                .Note.Value = Auxlinha

                                Quantidades = "" & Dr.GetValue(Dr.GetOrdinal("QuantLinhaDoc"))
                                .InvoicedQuantity = New InvoicedQuantityType()
                                .InvoicedQuantity.Value = Quantidades
                                .InvoicedQuantity.unitCode = "" & Dr.GetValue(Dr.GetOrdinal("UnidLinhaDoc"))

                                ' The net amount becomes LineExtensionAmount and is the base for
                                ' the unit price below.
                                dTotalInicialDoc = "" & Dr.GetValue(Dr.GetOrdinal("LiquidoLinhaDoc"))
                                TotalMercadoriaAcumulada += dTotalInicialDoc
                                .LineExtensionAmount = New LineExtensionAmountType()
                                .LineExtensionAmount.currencyID = sMoeda
                                .LineExtensionAmount.Value = dTotalInicialDoc

                                ' Same unit-price rule as the credit note: 25.00 over 4 units
                                ' gives 6.25; zero or negative quantity falls back to PvpLinhaDoc.
                                If Quantidades > 0 Then
                                    dTotalInicialDoc = dTotalInicialDoc / Quantidades
                                    dTotalInicialDoc = Math.Round(dTotalInicialDoc, 2)
                                Else
                                    dTotalInicialDoc = "" & Dr.GetValue(Dr.GetOrdinal("PvpLinhaDoc"))
                                End If
                                .Price = New PriceType()
                                .Price.PriceAmount = New PriceAmountType()
                                .Price.PriceAmount.currencyID = sMoeda
                                .Price.PriceAmount.Value = dTotalInicialDoc

                                .Item = New ItemType1()
                                .Item.Name = New NameType1()
                                .Item.Name.Value = "" & Dr.GetValue(Dr.GetOrdinal("DesignProd"))

                                .Item.SellersItemIdentification = New ItemIdentificationType()
                                .Item.SellersItemIdentification.ID = New IDType()
                                .Item.SellersItemIdentification.ID.Value = "" & Dr.GetValue(Dr.GetOrdinal("RefProduto"))

                                'Percentagem de Iva
                                PercentagemIva = "" & Dr.GetValue(Dr.GetOrdinal("IvaLinhaDoc"))

                                .Item.ClassifiedTaxCategory = New TaxCategoryType1
                                .Item.ClassifiedTaxCategory.Percent = New PercentType1()
                                .Item.ClassifiedTaxCategory.Percent.Value = PercentagemIva
                                ' For a zero rate, the line-level exemption code and reason are
                                ' stored here; LoadInfoLinha reads them back for the
                                ' AdditionalItemProperty pairs.
                                If PercentagemIva = 0 Then
                                    'obter a informação da isenção
                                    .Item.ClassifiedTaxCategory.TaxExemptionReasonCode = New TaxExemptionReasonCodeType()
                                    .Item.ClassifiedTaxCategory.TaxExemptionReasonCode.Value = "" & Dr.GetValue(Dr.GetOrdinal("CodIsencao"))

                                    .Item.ClassifiedTaxCategory.TaxExemptionReason = New TaxExemptionReasonType()
                                    .Item.ClassifiedTaxCategory.TaxExemptionReason.Value = "" & Dr.GetValue(Dr.GetOrdinal("MotivoIsencao"))
                                End If

                                .Item.ClassifiedTaxCategory.TaxScheme = New TaxSchemeType1()
                                .Item.ClassifiedTaxCategory.TaxScheme.ID = New IDType
                                .Item.ClassifiedTaxCategory.TaxScheme.ID.Value = sRefVat

                            End With

                            ' CIUSLine 1 writes each line immediately and clears the buffer, so
                            ' later text rows lead the next product's note.
                            If m_Empresa.CIUSLine = 1 Then
                                FieldX = LoadInfoLinha(oDoc, LinhaFT)
                                sbBuilder.Append(FieldX)

                                Auxlinha = ""
                                BNota = False
                            End If
                        Else
                            ' Text row: appended to the buffer after a vbCr, which LoadInfoLinha
                            ' later splits into separate notes.
                            BNota = True
                            sValor = "" & Dr.GetValue(Dr.GetOrdinal("DesProduto"))
                            sValor = sValor.Replace(vbCr, "")
                            Auxlinha = Auxlinha & vbCr & sValor
                        End If

                    Loop
                    ' Writes the line still held back in CIUSLine 0 mode, with any text rows read
                    ' after it.
                    If LinhaFT >= 0 And m_Empresa.CIUSLine = 0 Then
                        oDoc.InvoiceLine(LinhaFT).Note.Value = Auxlinha

                        FieldX = LoadInfoLinha(oDoc, LinhaFT)
                        sbBuilder.Append(FieldX)
                    End If


                    Dr.Close()

                    With oDoc
                        ' Closes the Invoice root; the surrounding With block adds nothing to it.
                        FieldX = FazTag(0, "/Invoice")
                        sbBuilder.Append(FieldX)
                    End With
                    ' Only here does the invoice become visible through DadosXML.
                    m_DadosXML = sbBuilder.ToString

                Else
                    ' No header row: the key is set to -1 and the method reports a missing
                    ' document.
                    Dr.Close()
                    m_DocID = -1
                    LoadDocumentoFT = False
                    m_Mensagem = "Documento não existe"
                End If

            Catch ex As DataException
                ' DataException gives the "(D)" message; any other exception goes to the generic
                ' branch.
                LoadDocumentoFT = False
                m_Mensagem = "Dados Documento(D):" & ex.Message
                Dr.Close()
            Catch ex As Exception
                Dr.Close()
                LoadDocumentoFT = False
                ' iTemPDF equal to 1 means the failure happened during the PDF read, so the
                ' message names a missing PDF.
                If iTemPDF = 1 Then
                    m_Mensagem = "Documento PDF não existe (F):" & ex.Message
                Else
                    m_Mensagem = "Dados Documento(G):" & ex.Message
                End If

            End Try

        End If

    End Function

    ''' <summary>
    ''' Renders one invoice line from oDoc.InvoiceLine(Linha) as XML text. The caller's note buffer
    ''' drives three outputs: each non-blank vbCr piece becomes a cbc:Note and again a
    ''' cbc:Description, and the whole note flattened onto one line and cut to 200 characters
    ''' becomes cbc:Name. Quantity, amounts, seller's item ID, tax category and, for a zero rate,
    ''' the exemption properties follow. The caller must have set Note, InvoicedQuantity,
    ''' LineExtensionAmount, Price and the item's tax fields.
    ''' </summary>
    Private Function LoadInfoLinha(Doc As InvoiceType, Linha As Integer) As String

        Dim sbLinha As New StringBuilder()
        Dim aVet As String() = Nothing
        Dim sAux As String = ""

        Dim FieldX As String

        Dim unitCod As String

        Dim Iva As Decimal
        Dim IvaCodigo As String

        ' Every value written here comes from the line object; no reader or query is used.
        With Doc.InvoiceLine(Linha)

            'Inicio da linha
            FieldX = FazTag(1, "cac:InvoiceLine")
            sbLinha.Append(FieldX)

            FieldX = FazItem(2, "cbc:ID", .ID.Value)
            sbLinha.Append(FieldX)

            sAux = .Note.Value

            ' Builds the item name from the note: CR LF pairs are dropped and remaining vbCr
            ' separators become spaces, so "Parafuso" & vbCr & "Cor azul" gives "Parafuso Cor
            ' azul". Text past 200 characters is cut.
            sAux = sAux.Replace(vbNewLine, "")
            sAux = sAux.Replace(vbCr, " ")
            If sAux.Length > 200 Then
                sAux = sAux.Substring(0, 200)
            End If

            ' The split is on vbCr, the separator used when Auxlinha is built. Each non-blank piece
            ' becomes its own cbc:Note. Blank pieces, such as the one left by a leading vbCr, are
            ' skipped.
            aVet = .Note.Value.Split(vbCr)
            For i As Integer = 0 To aVet.Length - 1
                If aVet(i).Trim.Length > 0 Then
                    FieldX = FazItem(2, "cbc:Note", aVet(i))
                    sbLinha.Append(FieldX)
                End If
            Next

            ' A Nothing unit code becomes an empty string so the ToUpper call below has a value to
            ' work on.
            unitCod = .InvoicedQuantity.unitCode
            If unitCod = Nothing Then
                unitCod = ""
            End If
            ' Unit code mapping: "UN" in any letter case, or an empty code, becomes C62; any other
            ' code, such as "KG", passes through unchanged.
            If unitCod.ToUpper = "UN" Or unitCod.Length = 0 Then
                'padrao
                unitCod = "C62"
            End If

            ' Quantity is written with three decimals and a point, so 2.5 gives "2.500".
            FieldX = FazItemQT(2, "cbc:InvoicedQuantity", unitCod, .InvoicedQuantity.Value)
            sbLinha.Append(FieldX)

            FieldX = FazItemMoeda(2, "cbc:LineExtensionAmount", .LineExtensionAmount.currencyID, .LineExtensionAmount.Value)
            sbLinha.Append(FieldX)

            FieldX = FazTag(2, "cac:Item")
            sbLinha.Append(FieldX)

            ' The same non-blank pieces are repeated as item descriptions inside cac:Item.
            For i As Integer = 0 To aVet.Length - 1
                If aVet(i).Trim.Length > 0 Then
                    FieldX = FazItem(3, "cbc:Description", aVet(i))
                    sbLinha.Append(FieldX)
                End If
            Next


            ' The name is the flattened note, trimmed, not the product designation stored on the
            ' item object.
            FieldX = FazItem(3, "cbc:Name", sAux.Trim)
            sbLinha.Append(FieldX)

            FieldX = FazTag(3, "cac:SellersItemIdentification")
            sbLinha.Append(FieldX)

            FieldX = FazItem(4, "cbc:ID", .Item.SellersItemIdentification.ID.Value)
            sbLinha.Append(FieldX)

            FieldX = FazTag(3, "/cac:SellersItemIdentification")
            sbLinha.Append(FieldX)

            FieldX = FazTag(3, "cac:ClassifiedTaxCategory")
            sbLinha.Append(FieldX)

            Iva = .Item.ClassifiedTaxCategory.Percent.Value

            ' Category code from the line rate, using the same table as the document subtotals, so
            ' a line at 23 and its subtotal both get NOR.
            Select Case Iva
                Case 0
                    IvaCodigo = "ISE"
                Case 23, 21, 20
                    IvaCodigo = "NOR"
                Case 13, 12, 10
                    IvaCodigo = "INT"
                Case 6, 5, 4
                    IvaCodigo = "RED"
                Case Else
                    IvaCodigo = "NOR"
            End Select

            FieldX = FazItem(4, "cbc:ID", IvaCodigo)
            sbLinha.Append(FieldX)

            ' Rate written with two decimals and a point: 23 gives "23.00".
            FieldX = FazItem(4, "cbc:Percent", .Item.ClassifiedTaxCategory.Percent.Value.ToString("#0.00").Replace(",", "."))
            sbLinha.Append(FieldX)

            FieldX = FazTag(4, "cac:TaxScheme")
            sbLinha.Append(FieldX)

            ' The tax scheme ID is the one the caller set on the line, VAT in both builders.
            FieldX = FazItem(5, "cbc:ID", .Item.ClassifiedTaxCategory.TaxScheme.ID.Value)
            sbLinha.Append(FieldX)

            FieldX = FazTag(4, "/cac:TaxScheme")
            sbLinha.Append(FieldX)

            FieldX = FazTag(3, "/cac:ClassifiedTaxCategory")
            sbLinha.Append(FieldX)

            ' For a zero rate, the line's exemption code and reason are written as two named
            ' AdditionalItemProperty pairs; the caller sets both objects exactly when the rate is
            ' 0, which this relies on.
            If Iva = 0 Then
                FieldX = FazTag(3, "cac:AdditionalItemProperty")
                sbLinha.Append(FieldX)

                FieldX = FazItem(4, "cbc:Name", "#TAXEXEMPTIONREASONCODE@CLASSIFIEDTAXCATEGORY#")
                sbLinha.Append(FieldX)

                FieldX = FazItem(4, "cbc:Value", .Item.ClassifiedTaxCategory.TaxExemptionReasonCode.Value)
                sbLinha.Append(FieldX)

                FieldX = FazTag(3, "/cac:AdditionalItemProperty")
                sbLinha.Append(FieldX)

                FieldX = FazTag(3, "cac:AdditionalItemProperty")
                sbLinha.Append(FieldX)

                FieldX = FazItem(4, "cbc:Name", "#TAXEXEMPTIONREASON@CLASSIFIEDTAXCATEGORY#")
                sbLinha.Append(FieldX)

                FieldX = FazItem(4, "cbc:Value", .Item.ClassifiedTaxCategory.TaxExemptionReason.Value)
                sbLinha.Append(FieldX)

                FieldX = FazTag(3, "/cac:AdditionalItemProperty")
                sbLinha.Append(FieldX)

            End If


            FieldX = FazTag(2, "/cac:Item")
            sbLinha.Append(FieldX)

            FieldX = FazTag(2, "cac:Price")
            sbLinha.Append(FieldX)

            ' Unit price with two decimals, for example 3.33.
            FieldX = FazItemMoeda(2, "cbc:PriceAmount", .Price.PriceAmount.currencyID, .Price.PriceAmount.Value)
            sbLinha.Append(FieldX)

            FieldX = FazTag(2, "/cac:Price")
            sbLinha.Append(FieldX)

            FieldX = FazTag(1, "/cac:InvoiceLine")
            sbLinha.Append(FieldX)

        End With

        Return sbLinha.ToString

    End Function

    ''' <summary>
    ''' Credit-note counterpart of LoadInfoLinha, taking the local line array instead of an
    ''' InvoiceType. Note, name, description, tax and exemption handling are the same; the line is
    ''' wrapped in CreditNoteLine and its quantity is written as CreditedQuantity.
    ''' </summary>
    Private Function LoadInfoLinhaNC(oLinesNC() As InvoiceLineType1, Linha As Integer) As String

        Dim sbLinha As New StringBuilder()
        Dim aVet As String() = Nothing
        Dim sAux As String = ""

        Dim FieldX As String

        Dim unitCod As String

        Dim Iva As Decimal
        Dim IvaCodigo As String

        With oLinesNC(Linha)

            'Inicio da linha
            FieldX = FazTag(1, "cac:CreditNoteLine")
            sbLinha.Append(FieldX)

            FieldX = FazItem(2, "cbc:ID", .ID.Value)
            sbLinha.Append(FieldX)

            sAux = .Note.Value

            ' The same flattening as in LoadInfoLinha: CR LF removed, vbCr turned into a space,
            ' and the name cut at 200 characters.
            sAux = sAux.Replace(vbNewLine, "")
            sAux = sAux.Replace(vbCr, " ")
            If sAux.Length > 200 Then
                sAux = sAux.Substring(0, 200)
            End If

            ' The split is on vbCr, the separator used while building Auxlinha. Blank pieces are
            ' skipped.
            aVet = .Note.Value.Split(vbCr)
            For i As Integer = 0 To aVet.Length - 1
                If aVet(i).Trim.Length > 0 Then
                    FieldX = FazItem(2, "cbc:Note", aVet(i))
                    sbLinha.Append(FieldX)
                End If
            Next

            unitCod = .InvoicedQuantity.unitCode
            ' A Nothing unit code becomes empty so the comparison below can run.
            If unitCod = Nothing Then
                unitCod = ""
            End If
            If unitCod.ToUpper = "UN" Or unitCod.Length = 0 Then
                'padrao
                unitCod = "C62"
            End If

            ' Quantity written with three decimals; an empty code or "UN" has already become C62.
            FieldX = FazItemQT(2, "cbc:CreditedQuantity", unitCod, .InvoicedQuantity.Value)
            sbLinha.Append(FieldX)

            FieldX = FazItemMoeda(2, "cbc:LineExtensionAmount", .LineExtensionAmount.currencyID, .LineExtensionAmount.Value)
            sbLinha.Append(FieldX)

            FieldX = FazTag(2, "cac:Item")
            sbLinha.Append(FieldX)

            For i As Integer = 0 To aVet.Length - 1
                If aVet(i).Trim.Length > 0 Then
                    FieldX = FazItem(3, "cbc:Description", aVet(i))
                    sbLinha.Append(FieldX)
                End If
            Next


            FieldX = FazItem(3, "cbc:Name", sAux.Trim)
            sbLinha.Append(FieldX)

            FieldX = FazTag(3, "cac:SellersItemIdentification")
            sbLinha.Append(FieldX)

            FieldX = FazItem(4, "cbc:ID", .Item.SellersItemIdentification.ID.Value)
            sbLinha.Append(FieldX)

            FieldX = FazTag(3, "/cac:SellersItemIdentification")
            sbLinha.Append(FieldX)

            FieldX = FazTag(3, "cac:ClassifiedTaxCategory")
            sbLinha.Append(FieldX)

            Iva = .Item.ClassifiedTaxCategory.Percent.Value

            ' Same rate-to-category table as the other builders: 6 gives RED and 0 gives ISE.
            Select Case Iva
                Case 0
                    IvaCodigo = "ISE"
                Case 23, 21, 20
                    IvaCodigo = "NOR"
                Case 13, 12, 10
                    IvaCodigo = "INT"
                Case 6, 5, 4
                    IvaCodigo = "RED"
                Case Else
                    IvaCodigo = "NOR"
            End Select

            FieldX = FazItem(4, "cbc:ID", IvaCodigo)
            sbLinha.Append(FieldX)

            FieldX = FazItem(4, "cbc:Percent", .Item.ClassifiedTaxCategory.Percent.Value.ToString("#0.00").Replace(",", "."))
            sbLinha.Append(FieldX)

            FieldX = FazTag(4, "cac:TaxScheme")
            sbLinha.Append(FieldX)

            FieldX = FazItem(5, "cbc:ID", .Item.ClassifiedTaxCategory.TaxScheme.ID.Value)
            sbLinha.Append(FieldX)

            FieldX = FazTag(4, "/cac:TaxScheme")
            sbLinha.Append(FieldX)

            FieldX = FazTag(3, "/cac:ClassifiedTaxCategory")
            sbLinha.Append(FieldX)

            ' Zero-rate credit lines get the exemption code and reason as two
            ' AdditionalItemProperty pairs, set by LoadDocumentoNC when the rate was 0.
            If Iva = 0 Then
                FieldX = FazTag(3, "cac:AdditionalItemProperty")
                sbLinha.Append(FieldX)

                FieldX = FazItem(4, "cbc:Name", "#TAXEXEMPTIONREASONCODE@CLASSIFIEDTAXCATEGORY#")
                sbLinha.Append(FieldX)

                FieldX = FazItem(4, "cbc:Value", .Item.ClassifiedTaxCategory.TaxExemptionReasonCode.Value)
                sbLinha.Append(FieldX)

                FieldX = FazTag(3, "/cac:AdditionalItemProperty")
                sbLinha.Append(FieldX)

                FieldX = FazTag(3, "cac:AdditionalItemProperty")
                sbLinha.Append(FieldX)

                FieldX = FazItem(4, "cbc:Name", "#TAXEXEMPTIONREASON@CLASSIFIEDTAXCATEGORY#")
                sbLinha.Append(FieldX)

                FieldX = FazItem(4, "cbc:Value", .Item.ClassifiedTaxCategory.TaxExemptionReason.Value)
                sbLinha.Append(FieldX)

                FieldX = FazTag(3, "/cac:AdditionalItemProperty")
                sbLinha.Append(FieldX)

            End If


            FieldX = FazTag(2, "/cac:Item")
            sbLinha.Append(FieldX)

            FieldX = FazTag(2, "cac:Price")
            sbLinha.Append(FieldX)

            FieldX = FazItemMoeda(2, "cbc:PriceAmount", .Price.PriceAmount.currencyID, .Price.PriceAmount.Value)
            sbLinha.Append(FieldX)

            FieldX = FazTag(2, "/cac:Price")
            sbLinha.Append(FieldX)

            ' Each call returns one complete CreditNoteLine element, which the caller appends to
            ' the document.
            FieldX = FazTag(1, "/cac:CreditNoteLine")
            sbLinha.Append(FieldX)

        End With

        Return sbLinha.ToString

    End Function

    ''' <summary>
    ''' Splits text at the first hyphen into a code and a name: "12-Caixa" gives "12" and "Caixa",
    ''' and "A-B-C" gives "A" and "B-C". Without a hyphen both outputs receive the whole text. It
    ''' returns True in every case.
    ''' </summary>
    Private Function SeparaEmb(Origem As String, ByRef Codigo As String, ByRef Nome As String) As Boolean
        Dim iPos As Integer
        iPos = Origem.IndexOf("-")
        If iPos >= 0 Then
            'Mistura dados
            Codigo = Origem.Substring(0, iPos)
            Nome = Origem.Substring(iPos + 1)
        Else
            Codigo = Origem
            Nome = Origem
        End If

        Return True
    End Function


    ''' <summary>
    ''' Keeps only the digits of the input by comparing each one-character substring with "0" and
    ''' "9": "PT 123.45" gives "12345". An empty input returns an empty string.
    ''' </summary>
    Private Function ComeLetras(sPalavra As String) As String
        Dim I As Integer = 0

        Dim sAux As String = ""
        Dim S As String = ""

        For I = 0 To sPalavra.Length - 1
            S = sPalavra.Substring(I, 1)
            If (S >= "0" And S <= "9") Then
                sAux = sAux & S
            End If
        Next

        Return sAux
    End Function


    ''' <summary>
    ''' Writes a bare tag line; closing tags are made by passing the name with a leading slash, so
    ''' "/cac:Party" gives " &lt;/cac:Party&gt;" followed by CR LF.
    ''' </summary>
    Private Function FazTag(iNivel As Integer, sItem As String) As String
        FazTag = NivelTab(iNivel) & "<" & sItem & ">" & vbCrLf
    End Function


    ''' <summary>
    ''' Writes one element with text content, escaping the value first; the other Faz helpers insert
    ''' their attribute and content values unescaped.
    ''' </summary>
    Private Function FazItem(iNivel As Integer, sItem As String, sValor As String) As String
        Dim sAux As String
        ' The ampersand is replaced first so that the & of the later &gt; and &lt; entities is not
        ' escaped again: "A&B<C" becomes "A&amp;B&lt;C".
        sAux = sValor.Replace("&", "&amp;")
        sAux = sAux.Replace(">", "&gt;")
        sAux = sAux.Replace("<", "&lt;")

        FazItem = NivelTab(iNivel) & "<" & sItem & ">" & sAux & "</" & sItem & ">" & vbCrLf
    End Function

    ''' <summary>
    ''' Amount element with a currencyID attribute.
    ''' </summary>
    Private Function FazItemMoeda(iNivel As Integer, sItem As String, sMoeda As String, vValor As Decimal) As String

        ' The ##0.00 format gives at least one integer digit, exactly two decimals and no
        ' thousands grouping; replacing a comma with a point keeps the text the same under a
        ' culture with a decimal comma, so 1234.5 gives "1234.50" and -12.3 gives "-12.30".
        FazItemMoeda = NivelTab(iNivel) & "<" & sItem & " currencyID=""" & sMoeda & """>" & vValor.ToString("##0.00").Replace(",", ".") & "</" & sItem & ">" & vbCrLf

    End Function

    ''' <summary>
    ''' Quantity element with a unitCode attribute, formatted like amounts but with three decimals,
    ''' so 0.5 gives "0.500".
    ''' </summary>
    Private Function FazItemQT(iNivel As Integer, sItem As String, sUnidade As String, vValor As Decimal) As String

        FazItemQT = NivelTab(iNivel) & "<" & sItem & " unitCode=""" & sUnidade & """>" & vValor.ToString("##0.000").Replace(",", ".") & "</" & sItem & ">" & vbCrLf

    End Function
    ''' <summary>
    ''' Element with mimeCode and filename attributes around a payload that the caller has already
    ''' Base64-encoded; Base64 text contains no markup characters.
    ''' </summary>
    Private Function FazItemMimeCode(iNivel As Integer, sItem As String, sMimeCode As String, sFilename As String, sValor As String) As String

        FazItemMimeCode = NivelTab(iNivel) & "<" & sItem & " mimeCode=""" & sMimeCode & """ filename=""" & sFilename & """>" & sValor & "</" & sItem & ">" & vbCrLf

    End Function
    ''' <summary>
    ''' Element with a schemeID attribute, used for the ATCUD and the e-mail endpoint.
    ''' </summary>
    Private Function FazItemSchemed(iNivel As Integer, sItem As String, sSCHCode As String, sValor As String) As String

        FazItemSchemed = NivelTab(iNivel) & "<" & sItem & " schemeID=""" & sSCHCode & """>" & sValor & "</" & sItem & ">" & vbCrLf

    End Function


    ''' <summary>
    ''' Indentation prefix. The level is multiplied by zero, so every level yields exactly one
    ''' space, and the nesting of the output is not shown by its indentation; editing this one line
    ''' changes the spacing of every element the class writes.
    ''' </summary>
    Private Function NivelTab(x As Integer) As String
        NivelTab = Space((x * 0) + 1)
    End Function

    ''' <summary>
    ''' Returns the part after the last backslash: "C:\docs\ft.pdf" gives "ft.pdf", and a name with
    ''' no backslash comes back whole.
    ''' </summary>
    Private Function GetBaseNameFile(sNameIn As String) As String
        Dim sFields() As String = sNameIn.Split("\")
        Return sFields(sFields.Length - 1)
    End Function


    ''' <summary>
    ''' Reads the whole file into memory, or returns Nothing when File.Exists reports it missing;
    ''' both callers Base64-encode the result directly.
    ''' </summary>
    Private Function GetBytesOfFile(sFile As String) As Byte()
        Dim Dados() As Byte = Nothing
        If File.Exists(sFile) Then
            Dados = File.ReadAllBytes(sFile)
        End If
        Return Dados
    End Function
End Class
