' Edits keyword categories while keeping track of which are new and which were renamed. The
' collection registers itself in the shared KeywordConfigItemValidationContext when constructed,
' and each item's name check searches that shared collection for another item with the same name.
' Items built with an id remember their original name so renames can be detected against it.
Imports System.ComponentModel.DataAnnotations

Namespace Taxonomy
Public Class KeywordConfigItemCollection
    Inherits ObjectCollection(Of KeywordConfigItem)

    Public Sub New(items As IEnumerable (Of KeywordConfigItem))
        ' The shared reference is set before items are added and always points to the most
        ' recently built collection.
        KeywordConfigItemValidationContext.KeywordItemCollection = Me
        Me.AddRange(items)
    End Sub

End Class

Public NotInheritable Class KeywordConfigItemValidationContext
    Public Shared Property KeywordItemCollection As KeywordConfigItemCollection = Nothing
    Private Sub New()
    End Sub
End Class

Public Class KeywordConfigItem
    Inherits ObjectBase

    ''' <summary>
    ''' Items created this way keep an empty Id and therefore count as new.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(id As Guid, name As String)
        Me.Name = name
        _Id = id
        ' The original name is stored apart from the editable Name so later edits can be compared
        ' against it.
        _OriginName = name
    End Sub

    Private _name As String
    <CustomValidation(GetType(KeywordConfigItem), "NameValidation")> _
    <DataAnnotations.MIVETIAStringLength(50, "Kategorie")> _
    <DataAnnotations.MIVETIARequired("Kategorie")> _
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            SetProperty(_name, value, "Name")
        End Set
    End Property
    Public ReadOnly Property IsNew As Boolean
        Get
            ' An empty Guid marks an item that has no stored id yet.
            Return Id.Equals(Guid.Empty)
        End Get
    End Property
    Private _Id As Guid = Guid.Empty
    Public ReadOnly Property Id As Guid
        Get
            Return _Id
        End Get
    End Property

    Private ReadOnly Property OriginName As String = Nothing
    Public ReadOnly Property IsRenamed As Boolean
        Get
            ' New items have no original name, so they are never reported as renamed; the check
            ' below is case-sensitive, so changing only the case counts as a rename.
            If IsNew Then
                Return False
            Else
                Return Not OriginName.Equals(Name)
            End If
        End Get
    End Property

    Public Shared Function NameValidation(value As String, context As ValidationContext) As ValidationResult
        ' Blank values pass here; this check only looks for duplicates, compared without regard to
        ' case.
        If String.IsNullOrWhiteSpace(value) Then
            Return ValidationResult.Success
        Else
            Dim item As KeywordConfigItem = context.ObjectInstance
            Dim testName As String = value

            ' Other items in the collection may still have a Name of Nothing here.
            Dim newCount As Integer = KeywordConfigItemValidationContext.KeywordItemCollection.Where(
                Function(e) e IsNot item AndAlso
                    String.Equals(e.Name, testName, StringComparison.OrdinalIgnoreCase)).Count

            If newCount > 0 Then
                Return New ValidationResult(String.Format("Es ist bereits eine Kategorie '{0}' vorhanden.", value))
            Else
                Return ValidationResult.Success
            End If

        End If
    End Function
End Class
End Namespace
