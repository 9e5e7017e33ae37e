' Declares data classes that XmlSerializer maps to elements in the espap UBL extension namespaces:
' billing references, a sender party, broker metadata, two payment kinds and a certified program
' record. The classes hold only public fields, and the serializer reads their attributes to choose
' element names, namespaces and, for the broker, element order. A field with no explicit namespace
' falls into its class's espap AggregateComponents-2 namespace, while marked fields go to OASIS
' UBL or espap BasicComponents namespaces, so a single parent element mixes namespaces. A field
' left Nothing produces no element.
Option Strict Off
Option Explicit On

Imports System

''' <summary>
''' The XML type name is pinned to BillingReferenceType, so the suffixed class name never reaches
''' the output. As a document root it must be a BillingReference element in the espap namespace.
''' </summary>
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(TypeName:="BillingReferenceType", [Namespace]:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2"),  _
 System.Xml.Serialization.XmlRootAttribute("BillingReference", [Namespace]:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2", IsNullable:=false)>  _
Public Class BillingReferenceType1
    
    ''' <summary>
    ''' This field has no element attribute, so it is written as InvoiceDocumentReference in the
    ''' espap AggregateComponents-2 namespace and typed as DocumentReferenceType1. The self-billed
    ''' and reminder fields are written in the OASIS namespace and typed as DocumentReferenceType.
    ''' </summary>
    Public InvoiceDocumentReference As DocumentReferenceType1
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public SelfBilledInvoiceDocumentReference As DocumentReferenceType
    
    ''' <summary>
    ''' As with the invoice reference, this credit note reference stays in the espap namespace.
    ''' Moving it to the OASIS namespace would change the element that readers match.
    ''' </summary>
    Public CreditNoteDocumentReference As DocumentReferenceType1
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public SelfBilledCreditNoteDocumentReference As DocumentReferenceType
    
    Public DebitNoteDocumentReference As DocumentReferenceType1
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public ReminderDocumentReference As DocumentReferenceType
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public AdditionalDocumentReference As DocumentReferenceType
    
    ''' <summary>
    ''' Each array item becomes a sibling BillingReferenceLine element with no wrapping element. A
    ''' null or empty array writes nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("BillingReferenceLine", [Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public BillingReferenceLine() As BillingReferenceLineType
End Class

''' <summary>
''' As a root, this class reads and writes a SenderParty element, not an element named after the
''' class.
''' </summary>
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2"),  _
 System.Xml.Serialization.XmlRootAttribute("SenderParty", [Namespace]:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2", IsNullable:=false)>  _
Public Class DocResposePartyType
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public PartyName As PartyNameType
    
    ''' <summary>
    ''' The elements repeat directly under the party, one PartyTaxScheme per item, in the espap
    ''' aggregate namespace, because no namespace overrides it here.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("PartyTaxScheme")>  _
    Public PartyTaxScheme() As PartyTaxSchemeType1
    
    Public Contact As ContactType1
End Class

<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2"),  _
 System.Xml.Serialization.XmlRootAttribute("BrokerParty", [Namespace]:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2", IsNullable:=false)>  _
Public Class BrokerPartyType
    
    ''' <summary>
    ''' Every field in this class sets an Order, which XmlSerializer requires once any member uses
    ''' one. The numbers fix the sequence in which elements are written.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2", Order:=0)>  _
    Public RepositoryID As String
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2", Order:=1)>  _
    Public TransactionID As String
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2", Order:=2)>  _
    Public InputType As InputType
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2", Order:=3)>  _
    Public ReceivedDate As ReceivedDateType
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2", Order:=4)>  _
    Public OCRReceivedDate As ReceivedDateType
    
    ''' <summary>
    ''' This second field also maps to an element named InputType. Order 5 places it after
    ''' OCRReceivedDate, so a broker party can carry two InputType elements in different positions.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("InputType", [Namespace]:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2", Order:=5)>  _
    Public InputType1 As InputType
    
    ''' <summary>
    ''' XmlSerializer writes InputType1 only when this flag is True and sets the flag to True when
    ''' it reads that element. Assigning InputType1 without setting the flag drops the value on
    ''' output.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public InputType1Specified As Boolean
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2", Order:=6)>  _
    Public DestinationEmail As DestinationEmailType
End Class

''' <summary>
''' This ATMPayment root mixes namespaces: Entity, Reference and Description are in espap
''' BasicComponents, and Amount is in OASIS CommonBasicComponents.
''' </summary>
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2"),  _
 System.Xml.Serialization.XmlRootAttribute("ATMPayment", [Namespace]:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2", IsNullable:=false)>  _
Public Class ATMPaymentType
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2")>  _
    Public Entity As String
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2")>  _
    Public Reference As String
    
    ''' <summary>
    ''' The amount uses AmountType2 under the OASIS basic namespace, the same choice DUCPaymentType
    ''' makes, so both payment kinds share one amount shape.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public Amount As AmountType2
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2")>  _
    Public Description As String
End Class

''' <summary>
''' This DUCPayment root holds a reference, an amount and an optical line. The string fields carry
''' no format check here, so any text is serialized as given.
''' </summary>
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2"),  _
 System.Xml.Serialization.XmlRootAttribute("DUCPayment", [Namespace]:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2", IsNullable:=false)>  _
Public Class DUCPaymentType
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2")>  _
    Public Reference As String
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public Amount As AmountType2
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2")>  _
    Public OpticalLine As String
End Class

''' <summary>
''' This ATCertifiedProgram root holds three plain strings in the espap basic namespace. A string
''' left Nothing is omitted rather than written as an empty element.
''' </summary>
<System.SerializableAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2"),  _
 System.Xml.Serialization.XmlRootAttribute("ATCertifiedProgram", [Namespace]:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2", IsNullable:=false)>  _
Public Class ATCertifiedProgramType
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2")>  _
    Public Number As String
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2")>  _
    Public HashCode As String
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2")>  _
    Public Description As String
End Class
