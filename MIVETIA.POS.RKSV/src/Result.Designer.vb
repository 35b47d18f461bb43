<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType
    
    zertifikat
    
    zertifikatsseriennummer
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType1
    
    public_key
    
    zertifikat
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="https://finanzonline.bmf.gv.at/rkdb"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IsNullable:=false)>  _
Public Enum art_ob
    
    UID
    
    GLN
    
    FASTNR
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="https://finanzonline.bmf.gv.at/rkdb"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IsNullable:=false)>  _
Public Enum art_se
    
    SIGNATURKARTE
    
    EIGENES_HSM
    
    HSM_DIENSTLEISTER
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="https://finanzonline.bmf.gv.at/rkdb"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="https://finanzonline.bmf.gv.at/rkdb", IsNullable:=false)>  _
Public Enum art_se_ggs
    
    EIGENES_HSM
    
    SW_GGS
End Enum
