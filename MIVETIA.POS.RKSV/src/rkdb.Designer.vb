' <remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="https://finanzonline.bmf.gv.at/rkdb"), _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IsNullable:=False)> _
Public Class rkdb

    ''' <summary>
    ''' FON-Nr. oder FASt-Nr.
    ''' </summary>
    ''' <remarks/>
    Public Property fastnr() As String

    ''' <summary>
    ''' Sendungsidentifikation
    ''' </summary>
    ''' <remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")> _
    Public Property paket_nr() As String

    ''' <summary>
    ''' Datum/Uhrzeit
    ''' </summary>
    ''' <remarks/>
    Public Property ts_erstellung() As Date

    ''' <summary>
    ''' Zur Sendung eines Paketes werden Sätze benötigt. Es kann daher eine beliebige Anzahl von Anmeldungssätzen zu einer gemeinsamen Sendung gebündelt werden. Es ist unerheblich, welche Kassen oder welche Signatureinheit angemeldet wird, solange alle Sätze einem Eigentümer zugeordnet sind.
    ''' </summary>
    ''' <remarks/>
    <System.Xml.Serialization.XmlElementAttribute("ausfall_ggs", GetType(ausfall_ggs)), System.Xml.Serialization.XmlElementAttribute("ausfall_kasse", GetType(ausfall_kasse)), System.Xml.Serialization.XmlElementAttribute("ausfall_se", GetType(ausfall_se)), System.Xml.Serialization.XmlElementAttribute("belegpruefung", GetType(belegpruefung)), System.Xml.Serialization.XmlElementAttribute("registrierung_ggs", GetType(registrierung_ggs)), System.Xml.Serialization.XmlElementAttribute("registrierung_kasse", GetType(registrierung_kasse)), System.Xml.Serialization.XmlElementAttribute("registrierung_se", GetType(registrierung_se)), System.Xml.Serialization.XmlElementAttribute("wiederinbetriebnahme_ggs", GetType(wiederinbetriebnahme_ggs)), System.Xml.Serialization.XmlElementAttribute("wiederinbetriebnahme_kasse", GetType(wiederinbetriebnahme_kasse)), System.Xml.Serialization.XmlElementAttribute("wiederinbetriebnahme_se", GetType(wiederinbetriebnahme_se))> _
    Public Property Items() As Object()

End Class

''' <remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="https://finanzonline.bmf.gv.at/rkdb"), _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IsNullable:=False)> _
Public Class ausfall_ggs

    ''' <summary>
    ''' fortlaufende Nummer des Satzes als positive Ganzzahl
    ''' </summary>
    ''' <remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")> _
    Public Property satznr() As String

    ''' <summary>
    ''' Hinweistext des Eigentümers individuell für jeden Anmeldungssatz
    ''' </summary>
    ''' <remarks/>
    Public Property kundeninfo() As String

    ''' <remarks/>
    Public Property art_ob() As art_ob

    ''' <summary>
    ''' Organisation·bezeichnung = falls juristische Person Personennummer des Eigentümers
    ''' </summary>
    ''' <remarks/>
    Public Property ob() As String

    ''' <summary>
    ''' Zusatzbezeichnung des Eigentümers
    ''' </summary>
    ''' <remarks/>
    Public Property zusatz_ob() As String

    ''' <remarks/>
    <System.Xml.Serialization.XmlElementAttribute("ausfall", GetType(ausfall)), System.Xml.Serialization.XmlElementAttribute("ausserbetriebnahme", GetType(ausserbetriebnahme))> _
    Public Property Item() As Object

End Class

''' <remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="https://finanzonline.bmf.gv.at/rkdb"), _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IsNullable:=False)> _
Public Class ausfall

    ''' <remarks/>
    Public Property begruendung() As Integer

    ''' <summary>
    ''' Datum des beginns des Ausfalles
    ''' </summary>
    ''' <remarks/>
    Public Property beginn_ausfall() As Date

End Class

''' <remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="https://finanzonline.bmf.gv.at/rkdb"), _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IsNullable:=False)> _
Public Class ausserbetriebnahme

    ''' <remarks/>
    Public Property begruendung() As Integer

End Class

''' <remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="https://finanzonline.bmf.gv.at/rkdb"), _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IsNullable:=False)> _
Public Class ausfall_kasse

    ''' <summary>
    ''' fortlaufende Nummer des Satzes als positive Ganzzahl
    ''' </summary>
    ''' <remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")> _
    Public Property satznr() As String

    ''' <summary>
    ''' Hinweistext des Eigentümers individuell für jeden Anmeldungssatz
    ''' </summary>
    ''' <remarks/>
    Public Property kundeninfo() As String

    ''' <remarks/>
    Public Property kassenidentifikationsnummer() As String

    ''' <remarks/>
    <System.Xml.Serialization.XmlElementAttribute("ausfall", GetType(ausfall)), System.Xml.Serialization.XmlElementAttribute("ausserbetriebnahme", GetType(ausserbetriebnahme))> _
    Public Property Item() As Object

End Class

''' <remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="https://finanzonline.bmf.gv.at/rkdb"), _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IsNullable:=False)> _
Public Class ausfall_se

    ''' <summary>
    ''' fortlaufende Nummer des Satzes als positive Ganzzahl
    ''' </summary>
    ''' <remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")> _
    Public Property satznr() As String

    ''' <summary>
    ''' Hinweistext des Eigentümers individuell für jeden Anmeldungssatz
    ''' </summary>
    ''' <remarks/>
    Public Property kundeninfo() As String

    ''' <remarks/>
    Public Property zertifikatsseriennummer() As String

    ''' <remarks/>
    <System.Xml.Serialization.XmlElementAttribute("ausfall", GetType(ausfall)), System.Xml.Serialization.XmlElementAttribute("ausserbetriebnahme", GetType(ausserbetriebnahme))> _
    Public Property Item() As Object

End Class

''' <remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="https://finanzonline.bmf.gv.at/rkdb"), _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IsNullable:=False)> _
Public Class belegpruefung

    ''' <summary>
    ''' fortlaufende Nummer des Satzes als positive Ganzzahl
    ''' </summary>
    ''' <remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")> _
    Public Property satznr() As String

    ''' <summary>
    ''' Hinweistext des Eigentümers individuell für jeden Anmeldungssatz
    ''' </summary>
    ''' <remarks/>
    Public Property kundeninfo() As String

    ''' <remarks/>
    Public Property beleg() As String

End Class

''' <remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="https://finanzonline.bmf.gv.at/rkdb"), _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IsNullable:=False)> _
Public Class registrierung_ggs

    ''' <summary>
    ''' fortlaufende Nummer des Satzes als positive Ganzzahl
    ''' </summary>
    ''' <remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")> _
    Public Property satznr() As String

    ''' <summary>
    ''' Hinweistext des Eigentümers individuell für jeden Anmeldungssatz
    ''' </summary>
    ''' <remarks/>
    Public Property kundeninfo() As String

    ''' <remarks/>
    Public Property art_ob() As art_ob

    ''' <summary>
    ''' Organisationsbezeichnung = falls juristische Person · Personennummer des Eigentümers
    ''' </summary>
    ''' <remarks/>
    Public Property ob() As String

    ''' <summary>
    ''' Zusatzbezeichnung des Eigentümers
    ''' </summary>
    ''' <remarks/>
    Public Property zusatz_ob() As String

    ''' <remarks/>
    Public Property art_se_ggs() As art_se_ggs

    ''' <remarks/>
    <System.Xml.Serialization.XmlElementAttribute("public_key", GetType(String)), System.Xml.Serialization.XmlElementAttribute("zertifikat", GetType(String)), System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")> _
    Public Property Item() As String

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ItemElementName() As ItemChoiceType1

End Class

''' <remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="https://finanzonline.bmf.gv.at/rkdb"), _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IsNullable:=False)> _
Public Class registrierung_kasse

    ''' <summary>
    ''' fortlaufende Nummer des Satzes als positive Ganzzahl
    ''' </summary>
    ''' <remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")> _
    Public Property satznr() As String

    ''' <summary>
    ''' Hinweistext des Eigentümers individuell für jeden Anmeldungssatz
    ''' </summary>
    ''' <remarks/>
    Public Property kundeninfo() As String

    ''' <remarks/>
    Public Property kassenidentifikationsnummer() As String

    ''' <remarks/>
    Public Property anmerkung() As String

    ''' <remarks/>
    Public Property benutzerschluessel() As String

End Class
