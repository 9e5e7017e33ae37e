''' <summary>
''' The UBL 2.1 Invoice that LoadDocumentoFT fills and UBL_Invoice reads and writes. Fields are in
''' the schema's element order, which XmlSerializer keeps.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"),  _
 System.Xml.Serialization.XmlRootAttribute("Invoice", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:Invoice-2", IsNullable:=False)>  _
Public Class InvoiceType

    ''' <summary>
    ''' The Namespace on each attribute puts CustomizationID and the other basic fields in the cbc
    ''' namespace, and the aggregate fields below in cac. Each element's namespace therefore follows
    ''' these attributes, not the class's own Invoice-2 namespace.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public CustomizationID As CustomizationIDType

    ''' <summary>
    ''' The invoice number is plain element text. A Nothing reference leaves the ID element out,
    ''' while an IDType whose Value is Nothing still writes an empty ID element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public ID As IDType

    ''' <summary>
    ''' Written through DateType's date form, so only the calendar day is kept: a Date of 5 March
    ''' 2024 at 14:30 becomes "2024-03-05" and reads back as midnight of that day.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public IssueDate As IssueDateType

    ''' <summary>
    ''' Uses the same day-only form as IssueDate; leaving this reference Nothing drops DueDate from
    ''' the written XML.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public DueDate As DueDateType

    ''' <summary>
    ''' The code is held as free text and nothing here checks it against a code list, so any string
    ''' assigned is written as it stands.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public InvoiceTypeCode As InvoiceTypeCodeType

    ''' <summary>
    ''' A named XmlElementAttribute on an array makes each NoteType a separate Note sibling with no
    ''' wrapping element. An array of two gives two Note elements, and Nothing or an empty array
    ''' gives none.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("Note", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public Note() As NoteType

    ''' <summary>
    ''' This code is separate from the currencyID that every AmountType carries, so any agreement
    ''' between them depends only on the values assigned.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public DocumentCurrencyCode As DocumentCurrencyCodeType

    ''' <summary>
    ''' Repeats like Note: each DocumentReferenceType becomes one AdditionalDocumentReference
    ''' element in cac, and each can hold an embedded attachment.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("AdditionalDocumentReference", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public AdditionalDocumentReference() As DocumentReferenceType

    ''' <summary>
    ''' The supplier's party type offers legal entity and contact data. The customer field below
    ''' uses a smaller type, so the two parties share no class even though both write a Party
    ''' element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public AccountingSupplierParty As SupplierPartyType1

    ''' <summary>
    ''' The customer is held in an ASSupplierType, whose party has only name, address and tax
    ''' scheme, so no legal entity or contact can be written for the customer through it.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public AccountingCustomerParty As ASSupplierType

    ''' <summary>
    ''' Writes one Delivery element per array item, each with an optional date and location; Nothing
    ''' writes none.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("Delivery", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public Delivery() As DeliveryType1

    ''' <summary>
    ''' Holds a single TaxTotal. Its TaxAmount and the subtotals are assigned separately, so nothing
    ''' in these classes makes the subtotals add up to the total.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public TaxTotal As TaxTotalType1

    ''' <summary>
    ''' The document totals are stored as assigned and are not derived from InvoiceLine.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public LegalMonetaryTotal As MonetaryTotalType1

    ''' <summary>
    ''' Writes one InvoiceLine element per array item, in array order, after every other field,
    ''' because the serializer follows declaration order.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("InvoiceLine", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public InvoiceLine() As InvoiceLineType1
End Class

''' <summary>
''' Party below has no Namespace, so its element takes this class's cac namespace; the same holds
''' for every unattributed field in these aggregate classes.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class SupplierPartyType1

    ''' <summary>
    ''' The account identifier is written before Party because of field order.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public CustomerAssignedAccountID As CustomerAssignedAccountIDType

    ''' <summary>
    ''' The Party element in cac that holds the supplier's full party data.
    ''' </summary>
    Public Party As PartySupplierType
End Class

''' <summary>
''' Five optional parts are written in this order. A part left Nothing is omitted, so a supplier
''' with only a name writes just PartyName.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class PartySupplierType

    ''' <summary>
    ''' The supplier and the customer both wrap their name in this same PartyNameType.
    ''' </summary>
    Public PartyName As PartyNameType

    ''' <summary>
    ''' Uses AddressType1 with CountryType1, whereas the customer and the delivery location use
    ''' AddressType with CountryType. The two pairs have the same fields and write the same
    ''' elements.
    ''' </summary>
    Public PostalAddress As AddressType1

    ''' <summary>
    ''' PartyTaxSchemeType1 is shared with the customer party and pairs a CompanyID with a TaxScheme
    ''' ID.
    ''' </summary>
    Public PartyTaxScheme As PartyTaxSchemeType1

    ''' <summary>
    ''' Holds a second CompanyID, separate from the one inside PartyTaxScheme. Both are
    ''' CompanyIDType text but are assigned independently.
    ''' </summary>
    Public PartyLegalEntity As PartyLegalEntityType

    ''' <summary>
    ''' Telephone and e-mail are each optional and are left out when Nothing.
    ''' </summary>
    Public Contact As ContactType
End Class

''' <summary>
''' A wrapper that gives AccountingCustomerParty its single Party element.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class ASSupplierType

    ''' <summary>
    ''' Like the supplier's Party, this element is written in cac because no namespace is given.
    ''' </summary>
    Public Party As ASPartySupplierType
End Class

''' <summary>
''' Holds only three parts, in this order; no other party data can be set for the customer through
''' this class.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class ASPartySupplierType

    Public PartyName As PartyNameType

    ''' <summary>
    ''' The same AddressType class that LocationType1 uses for delivery addresses.
    ''' </summary>
    Public PostalAddress As AddressType

    Public PartyTaxScheme As PartyTaxSchemeType1
End Class

''' <summary>
''' Wraps Name so that PartyName is a cac element holding one cbc Name.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class PartyNameType

    ''' <summary>
    ''' NameType1 is text only; a Name whose Value is Nothing writes an empty Name element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public Name As NameType1
End Class

''' <summary>
''' Street, city, postal code and country are written in that order, and each is optional. This
''' class is used by the customer party and by LocationType1.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class AddressType

    ''' <summary>
    ''' The street text is written as given; nothing here splits it or limits its length.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public StreetName As StreetNameType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public CityName As CityNameType

    ''' <summary>
    ''' Held as a string, so postal codes with leading zeros or hyphens keep their exact form.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public PostalZone As PostalZoneType

    ''' <summary>
    ''' A Country element in cac that holds only an IdentificationCode.
    ''' </summary>
    Public Country As CountryType
End Class

''' <summary>
''' Has the same fields and output as AddressType; of the classes shown, only the supplier's party
''' uses it.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class AddressType1

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public StreetName As StreetNameType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public CityName As CityNameType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public PostalZone As PostalZoneType

    ''' <summary>
    ''' CountryType1 differs from CountryType only by its class name.
    ''' </summary>
    Public Country As CountryType1
End Class

''' <summary>
''' Holds a single country IdentificationCode as text.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class CountryType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public IdentificationCode As IdentificationCodeType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class CountryType1

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public IdentificationCode As IdentificationCodeType
End Class

''' <summary>
''' Pairs a tax identifier with the scheme it belongs to; both parties use this class.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class PartyTaxSchemeType1

    ''' <summary>
    ''' The CompanyID text is not checked for format here.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public CompanyID As CompanyIDType

    ''' <summary>
    ''' A TaxScheme element in cac holding only its cbc ID.
    ''' </summary>
    Public TaxScheme As TaxSchemeType1
End Class

''' <summary>
''' The shared scheme type: both party tax schemes and both tax category classes point to it.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class TaxSchemeType1

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public ID As IDType
End Class

''' <summary>
''' Holds only a CompanyID, apart from the one in PartyTaxSchemeType1.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class PartyLegalEntityType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public CompanyID As CompanyIDType
End Class

''' <summary>
''' Contact details for the supplier only, since the customer's party type has no Contact field.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class ContactType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public Telephone As TelephoneType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public ElectronicMail As ElectronicMailType
End Class

''' <summary>
''' One Delivery element. Both fields are optional, so an empty DeliveryType1 writes an empty
''' Delivery element.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class DeliveryType1

    ''' <summary>
    ''' Uses the same day-only date form as IssueDate.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public ActualDeliveryDate As ActualDeliveryDateType

    ''' <summary>
    ''' Reuses AddressType, so a delivery address has the same four optional parts as the
    ''' customer's.
    ''' </summary>
    Public DeliveryLocation As LocationType1
End Class

''' <summary>
''' A location identifier followed by its address.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class LocationType1

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public ID As IDType

    Public Address As AddressType
End Class

''' <summary>
''' The invoice-level tax block: one total amount, then any number of subtotals.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class TaxTotalType1

    ''' <summary>
    ''' TaxAmount is an AmountType, so it carries its own currencyID attribute next to the value.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public TaxAmount As TaxAmountType

    ''' <summary>
    ''' Writes one TaxSubtotal element per array item; Nothing gives a TaxTotal with only TaxAmount.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("TaxSubtotal", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public TaxSubtotal() As TaxTotalTypeTaxSubtotal
End Class

''' <summary>
''' With AnonymousType:=True the class maps to an element type declared inline in the schema, not to
''' a named schema type. Its element name comes from the TaxSubtotal attribute on TaxTotalType1.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class TaxTotalTypeTaxSubtotal

    ''' <summary>
    ''' The base amount for this subtotal. With a base of 100.00 and a Percent of 10, the matching
    ''' TaxAmount would be 10.00, but the class stores all three values without relating them.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public TaxableAmount As TaxableAmountType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public TaxAmount As TaxAmountType

    ''' <summary>
    ''' Uses the anonymous TaxTotalTypeTaxSubtotalTaxCategory, not TaxCategoryType1; of the two,
    ''' only this one has an ID.
    ''' </summary>
    Public TaxCategory As TaxTotalTypeTaxSubtotalTaxCategory
End Class

''' <summary>
''' The category written inside subtotals: ID, Percent, exemption code, exemption reason, then
''' scheme.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class TaxTotalTypeTaxSubtotalTaxCategory

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public ID As IDType

    ''' <summary>
    ''' Percent has no attribute. Its Decimal is written as stored, with "." as the separator
    ''' whatever the machine's culture.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public Percent As PercentType1

    ''' <summary>
    ''' The exemption code and the exemption reason are separate elements, and filling one does not
    ''' fill the other.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public TaxExemptionReasonCode As TaxExemptionReasonCodeType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public TaxExemptionReason As TaxExemptionReasonType

    ''' <summary>
    ''' The same TaxSchemeType1 used by the party tax schemes.
    ''' </summary>
    Public TaxScheme As TaxSchemeType1
End Class

''' <summary>
''' Has the same fields as TaxTotalTypeTaxSubtotalTaxCategory except ID, so a category written
''' through this class has no ID element.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class TaxCategoryType1

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public Percent As PercentType1

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public TaxExemptionReasonCode As TaxExemptionReasonCodeType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public TaxExemptionReason As TaxExemptionReasonType

    Public TaxScheme As TaxSchemeType1
End Class

''' <summary>
''' The four document totals, each an AmountType subclass that carries its own currencyID.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class MonetaryTotalType1

    ''' <summary>
    ''' Nothing here sums the line amounts; this holds whatever value is assigned.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public LineExtensionAmount As LineExtensionAmountType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public TaxExclusiveAmount As TaxExclusiveAmountType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public TaxInclusiveAmount As TaxInclusiveAmountType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public PayableAmount As PayableAmountType
End Class

''' <summary>
''' One invoice line: Item and Price are written in cac, the other fields in cbc.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class InvoiceLineType1

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public ID As IDType

    ''' <summary>
    ''' A single Note, not an array as on InvoiceType, so a line can carry at most one note.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public Note As NoteType

    ''' <summary>
    ''' The quantity value with its unitCode attribute; a Nothing unitCode leaves the attribute out.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public InvoicedQuantity As InvoicedQuantityType

    ''' <summary>
    ''' Nothing here multiplies InvoicedQuantity by PriceAmount: 3 units at 10.00 give 30.00 only if
    ''' 30.00 is assigned.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public LineExtensionAmount As LineExtensionAmountType

    Public Item As ItemType1

    ''' <summary>
    ''' A Price element in cac wrapping one PriceAmount.
    ''' </summary>
    Public Price As PriceType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class PriceType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public PriceAmount As PriceAmountType
End Class

''' <summary>
''' An item identifier that is only an ID element.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class ItemIdentificationType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public ID As IDType
End Class

''' <summary>
''' A reference to another document: an ID, any number of descriptions, and an optional attachment.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class DocumentReferenceType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public ID As IDType

    ''' <summary>
    ''' Repeats like Note: one DocumentDescription element per array item, with no wrapper.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("DocumentDescription", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public DocumentDescription() As DocumentDescriptionType

    ''' <summary>
    ''' Attachment is written in cac and wraps the embedded binary object.
    ''' </summary>
    Public Attachment As AttachmentType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class AttachmentType

    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public EmbeddedDocumentBinaryObject As EmbeddedDocumentBinaryObjectType
End Class

''' <summary>
''' An embedded file: two attributes plus base64 content, in cbc because
''' EmbeddedDocumentBinaryObject is a basic component.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class EmbeddedDocumentBinaryObjectType

    ''' <summary>
    ''' mimeCode is written as an unqualified attribute and is left out when Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public mimeCode As String

    ''' <summary>
    ''' filename follows the same rule as mimeCode.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public filename As String

    ''' <summary>
    ''' With base64Binary the bytes are written as base64 text and decoded back on reading, so Value
    ''' holds the raw file. Every 3 bytes become 4 characters, so a 300-byte file writes 400
    ''' characters.
    ''' </summary>
    <System.Xml.Serialization.XmlTextAttribute(DataType:="base64Binary")>  _
    Public Value() As Byte
End Class

''' <summary>
''' Base of the cbc amount types: the value with two decimals and its currency.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")>  _
Public Class AmountType

    ''' <summary>
    ''' Every amount element repeats its own currencyID; Nothing omits the attribute.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public currencyID As String

    ''' <summary>
    ''' The Decimal text is written and read with "." as the separator, whatever the culture of the
    ''' machine.
    ''' </summary>
    <System.Xml.Serialization.XmlTextAttribute()>  _
    Public Value As Decimal
End Class

''' <summary>
''' Used both for the TaxTotal amount and for each subtotal's tax.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class TaxAmountType
    Inherits AmountType
End Class

''' <summary>
''' Each AmountType subclass adds nothing; it only gives the amount its own cbc type name, while its
''' element name comes from the field that holds it.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class TaxableAmountType
    Inherits AmountType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class LineExtensionAmountType
    Inherits AmountType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class TaxExclusiveAmountType
    Inherits AmountType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class TaxInclusiveAmountType
    Inherits AmountType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class PayableAmountType
    Inherits AmountType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class PriceAmountType
    Inherits AmountType
End Class

''' <summary>
''' The base for quantities: the numeric value as element text plus a unitCode attribute.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")>  _
Public Class QuantityType

    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public unitCode As String

    <System.Xml.Serialization.XmlTextAttribute()>  _
    Public Value As Decimal
End Class

''' <summary>
''' The invoice-line quantity; it adds nothing to QuantityType.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class InvoicedQuantityType
    Inherits QuantityType
End Class

''' <summary>
''' A bare decimal, unlike AmountType and QuantityType, which carry an attribute.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class PercentType1

    <System.Xml.Serialization.XmlTextAttribute()>  _
    Public Value As Decimal
End Class

''' <summary>
''' DataType "date" writes the value as "yyyy-MM-dd" and drops the time. This is the same text form
''' CVTextoData parses, so "2024-03-05" from the database writes back as "2024-03-05".
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")>  _
Public Class DateType

    <System.Xml.Serialization.XmlTextAttribute(DataType:="date")>  _
    Public Value As Date
End Class

''' <summary>
''' The date subclasses add nothing and differ only in the element that uses them.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class IssueDateType
    Inherits DateType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class DueDateType
    Inherits DateType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class ActualDeliveryDateType
    Inherits DateType
End Class

''' <summary>
''' Base of the cbc text, name, code and identifier types: the element text alone.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")>  _
Public Class TextType

    ''' <summary>
    ''' The element's whole text; Nothing writes an empty element, and reading an empty element
    ''' gives an empty string.
    ''' </summary>
    <System.Xml.Serialization.XmlTextAttribute()>  _
    Public Value As String
End Class

''' <summary>
''' The one identifier type used for the invoice, tax scheme, category, location, line, item
''' identification and document reference IDs.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class IDType
    Inherits TextType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class CustomizationIDType
    Inherits TextType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class CustomerAssignedAccountIDType
    Inherits TextType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class CompanyIDType
    Inherits TextType
End Class

''' <summary>
''' The code is free text; no allowed values are enforced.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class InvoiceTypeCodeType
    Inherits TextType
End Class

''' <summary>
''' A currency code held as plain text, not tied to any AmountType currencyID.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class DocumentCurrencyCodeType
    Inherits TextType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class IdentificationCodeType
    Inherits TextType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class TaxExemptionReasonCodeType
    Inherits TextType
End Class

''' <summary>
''' Used both for the repeated Note on InvoiceType and for the single Note on InvoiceLineType1.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class NoteType
    Inherits TextType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class StreetNameType
    Inherits TextType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class CityNameType
    Inherits TextType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class PostalZoneType
    Inherits TextType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class TelephoneType
    Inherits TextType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class ElectronicMailType
    Inherits TextType
End Class

''' <summary>
''' Used through the DocumentDescription array on DocumentReferenceType.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class DocumentDescriptionType
    Inherits TextType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class TaxExemptionReasonType
    Inherits TextType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class NameType1
    Inherits TextType
End Class

' Types that AppResponse.vb and ItemType1.vb name for fields that nothing fills.
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class DocumentReferenceType1
End Class

''' <summary>
''' These classes have no fields, so a non-Nothing instance writes an empty element and Nothing
''' writes nothing.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class BillingReferenceLineType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class ContactType1
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class InputType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class ReceivedDateType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class DestinationEmailType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class AmountType2
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class ConsentIndicatorType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class ConsentDisclaimerTextType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class GoodsIndicatorType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class ServiceConfirmationType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
Public Class DescriptionType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class CommodityClassificationType
End Class

<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
Public Class ItemPropertyType1
End Class
