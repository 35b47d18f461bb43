''' <summary>
''' Mono's WCF leaves the contract's known types out on synchronous operations, so a SignaturParameter is refused
''' as "not expected". This serializer behaviour adds them again on every operation; the wire format stays the same.
''' </summary>
Public Class KnownTypesSerializerBehavior
    Inherits DataContractSerializerOperationBehavior

    Private Shared ReadOnly KnownTypes As Type() = {GetType(Sicherheitsverordnung.SignaturParameter), GetType(Sicherheitsverordnung.Belegdaten)}

    Public Sub New(Operation As OperationDescription)
        MyBase.New(Operation)
    End Sub

    Public Overrides Function CreateSerializer(Type As Type, Name As String, Ns As String, Known As IList(Of Type)) As XmlObjectSerializer
        Return New DataContractSerializer(Type, Name, Ns, Known.Union(KnownTypes))
    End Function

    Public Overrides Function CreateSerializer(Type As Type, Name As Xml.XmlDictionaryString, Ns As Xml.XmlDictionaryString, Known As IList(Of Type)) As XmlObjectSerializer
        Return New DataContractSerializer(Type, Name, Ns, Known.Union(KnownTypes))
    End Function

    Public Shared Sub Apply(Contract As ContractDescription)
        For Each operation In Contract.Operations
            operation.Behaviors.Remove(Of DataContractSerializerOperationBehavior)()
            operation.Behaviors.Add(New KnownTypesSerializerBehavior(operation))
        Next
    End Sub

End Class
