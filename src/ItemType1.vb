' Plain data classes that XmlSerializer maps to and from an item record and its parts. ItemType1
' holds a GoodsServiceType, which carries two indicator values, while ConsentDisclaimerType stands
' alone here. None of the classes has logic: the serializer fills and reads their public fields
' directly, and a field left Nothing is simply not written.
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization


''' <summary>
''' The root attribute lets a ConsentDisclaimer element in the AggregateComponents-2 namespace be
''' read directly as the document root into this class.
''' </summary>
<System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2"),  _
 Global.System.Xml.Serialization.XmlRootAttribute("ConsentDisclaimer", Namespace:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2", IsNullable:=false)>  _
Public Class ConsentDisclaimerType
    
    ''' <summary>
    ''' Both fields live in the BasicComponents-2 namespace rather than the class's own namespace. A
    ''' document that puts these elements in the aggregate namespace will not bind them, and the
    ''' fields stay Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2")>  _
    Public ConsentIndicator As ConsentIndicatorType
    
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2")>  _
    Public ConsentDisclaimerText As ConsentDisclaimerTextType
    
End Class

<System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2"),  _
 Global.System.Xml.Serialization.XmlRootAttribute("GoodsService", Namespace:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2", IsNullable:=false)>  _
Public Class GoodsServiceType
    
    ''' <summary>
    ''' As in ConsentDisclaimerType, both indicators are read and written only under
    ''' BasicComponents-2.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2")>  _
    Public GoodsIndicator As GoodsIndicatorType
    
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="urn:espap:names:specification:ubl:schema:xsd:BasicComponents-2")>  _
    Public ServiceConfirmation As ServiceConfirmationType
    
End Class

''' <summary>
''' TypeName keeps the schema type name ItemType even though the class is named ItemType1, so
''' renaming the class leaves the XML unchanged.
''' </summary>
<System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(TypeName:="ItemType", [Namespace]:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2"),  _
 Global.System.Xml.Serialization.XmlRootAttribute("Item", Namespace:="urn:espap:names:specification:ubl:schema:xsd:AggregateComponents-2", IsNullable:=false)>  _
Public Class ItemType1
    
    ''' <summary>
    ''' With no element attribute, this field is written in the class's own AggregateComponents-2
    ''' namespace.
    ''' </summary>
    Public GoodsService As GoodsServiceType
    
    ''' <summary>
    ''' These fields switch to the oasis CommonBasicComponents-2 namespace. The three identification
    ''' fields below share one type and are told apart only by their element names.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public Description As DescriptionType
    
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>  _
    Public Name As NameType1
    
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public BuyersItemIdentification As ItemIdentificationType
    
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public SellersItemIdentification As ItemIdentificationType
    
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public StandardItemIdentification As ItemIdentificationType
    
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>  _
    Public CommodityClassification As CommodityClassificationType
    
    ''' <summary>
    ''' Like GoodsService, this field uses the class's own namespace.
    ''' </summary>
    Public ClassifiedTaxCategory As TaxCategoryType1
    
    ''' <summary>
    ''' XmlElement on an array writes each entry as a repeated sibling AdditionalItemProperty
    ''' element with no wrapper. An array that is Nothing or empty writes nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("AdditionalItemProperty")>  _
    Public AdditionalItemProperty() As ItemPropertyType1
    
End Class
