''' <summary>
''' Data classes that XmlSerializer maps to root elements in the rkdb namespace, one for SE
''' registration and one each for reinstating a GGS, a Kasse or an SE. Each class holds satznr as a
''' string that the schema types as positiveInteger, plus kundeninfo and fields specific to its
''' record. registrierung_se is the only class with an element choice, where Item holds the text and
''' ItemElementName picks the element name it is written under.
''' </summary>
<System.Serializable(),
System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"),
System.Diagnostics.DebuggerStepThrough(),
System.ComponentModel.DesignerCategory("code"),
System.Xml.Serialization.XmlType(AnonymousType:=True, [Namespace]:="https://finanzonline.bmf.gv.at/rkdb"),
System.Xml.Serialization.XmlRoot([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IsNullable:=False)>
Public Class registrierung_se
#Region "Properties"
	''' <summary>
	''' Laufende Nummer des Satzes.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")>
	Public Property satznr As String
	''' <summary>
	''' A value of Nothing is left out of the XML rather than written as an empty element.
	''' </summary>
	Public Property kundeninfo As String
	''' <summary>
	''' Art der SE
	''' </summary>
	Public Property art_se As art_se
	Public Property vda_id As String
	''' <summary>
	''' The serializer writes Item under the element that ItemElementName names. For example, if
	''' ItemElementName is set to the zertifikatsseriennummer member and Item is "123", the output
	''' is &lt;zertifikatsseriennummer&gt;123&lt;/zertifikatsseriennummer&gt;. Reading sets
	''' ItemElementName from whichever of the two elements appeared.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute("zertifikat", GetType(String)),
	System.Xml.Serialization.XmlElementAttribute("zertifikatsseriennummer", GetType(String)),
	System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")>
	Public Property Item As String
	''' <summary>
	''' This property is not written to the XML itself and only steers Item, so it must match Item
	''' before serializing.
	''' </summary>
	<System.Xml.Serialization.XmlIgnoreAttribute()>
	Public Property ItemElementName As ItemChoiceType
#End Region
End Class
''' <summary>
''' ende_ausfall is a Date value type, so it is written even if never assigned, carrying the default
''' date.
''' </summary>
<System.Serializable(),
System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"),
System.Diagnostics.DebuggerStepThrough(),
System.ComponentModel.DesignerCategory("code"),
System.Xml.Serialization.XmlType(AnonymousType:=True, [Namespace]:="https://finanzonline.bmf.gv.at/rkdb"),
System.Xml.Serialization.XmlRoot([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IsNullable:=False)>
Public Class wiederinbetriebnahme_ggs
#Region "Properties"
	''' <summary>
	''' Laufende Nummer des Satzes.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")>
	Public Property satznr As String
	Public Property kundeninfo As String
	''' <summary>
	''' Art der OB
	''' </summary>

	Public Property art_ob As art_ob
	''' <summary>
	''' Organisationsbezeichnung
	''' </summary>
	Public Property ob As String
	''' <summary>
	''' Zusätzliche Organisationsbezeichnung
	''' </summary>
	Public Property zusatz_ob As String
	''' <summary>
	''' Ende des Ausfalls
	''' </summary>
	Public Property ende_ausfall As Date
#End Region
End Class
''' <summary>
''' The XML form of ende_ausfall depends on the Date's Kind: a Local value carries its zone offset,
''' while an Unspecified value has none.
''' </summary>
<System.Serializable(),
System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"),
System.Diagnostics.DebuggerStepThrough(),
System.ComponentModel.DesignerCategory("code"),
System.Xml.Serialization.XmlType(AnonymousType:=True, [Namespace]:="https://finanzonline.bmf.gv.at/rkdb"),
System.Xml.Serialization.XmlRoot([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IsNullable:=False)>
Public Class wiederinbetriebnahme_kasse
#Region "Properties"
	''' <summary>
	''' Laufende Nummer des Satzes.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")>
	Public Property satznr As String
	Public Property kundeninfo As String
	''' <summary>
	''' This is a plain string with no format check here.
	''' </summary>
	Public Property kassenidentifikationsnummer As String
	''' <summary>
	''' Ende des Ausfalls in lokaler Zeit, zeitzonen- und sommerzeitmarkiert
	''' </summary>
	Public Property ende_ausfall As Date
#End Region
End Class
<System.Serializable(),
System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"),
System.Diagnostics.DebuggerStepThrough(),
System.ComponentModel.DesignerCategory("code"),
System.Xml.Serialization.XmlType(AnonymousType:=True, [Namespace]:="https://finanzonline.bmf.gv.at/rkdb"),
System.Xml.Serialization.XmlRoot([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IsNullable:=False)>
Public Class wiederinbetriebnahme_se
#Region "Properties"
	''' <summary>
	''' Laufende Nummer des Satzes.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")>
	Public Property satznr As String
	Public Property kundeninfo As String
	''' <summary>
	''' Here the serial number is a fixed element, unlike the choice in registrierung_se.
	''' </summary>
	Public Property zertifikatsseriennummer As String
	''' <summary>
	''' Ende des Ausfalls in lokaler Zeit, zeitzonen- und sommerzeitmarkiert
	''' </summary>
	Public Property ende_ausfall As Date
#End Region
End Class
