' Holds editable root folder (container) names next to names that already exist.
' RootFolderCollection publishes itself through the shared RootFolderValidationContext on
' construction, and each RootFolderItem's name check reads that shared reference to find
' duplicates among existing names and sibling items. Initialize fills both lists, and the
' collection-level check requires at least one named item or existing folder.
Imports System.Collections.ObjectModel
Imports System.ComponentModel.DataAnnotations
Namespace Management
Public Class RootFolderItem
    Inherits ObjectBase

    Public Sub New()
    End Sub
    Private _folderName As String = String.Empty
    <CustomValidation(GetType(RootFolderItem), "FolderNameValidation")> _
    <DataAnnotations.MIVETIAStringLength(50, "Bezeichnung")> _
    Public Property FolderName As String
        Get
            Return _folderName
        End Get
        Set(value As String)
            SetProperty(_folderName, value, NameOf(FolderName))
        End Set
    End Property


    Public Shared Function FolderNameValidation(value As String, context As ValidationContext) As ValidationResult
        ' Blank names pass here; GetRootFolderItems skips them later.
        If String.IsNullOrWhiteSpace(value) Then
            Return ValidationResult.Success
        Else
            Dim item As RootFolderItem = context.ObjectInstance
            Dim testName As String = value
            ' Both counts compare without regard to case, so 'Docs' clashes with an existing
            ' 'docs'; the item itself is excluded by reference, so its own current name is not
            ' counted as a duplicate.
            Dim newCount As Integer = RootFolderValidationContext.RootFolderCollection.ExistingRootFolders.Where(
                Function(e) e.Equals(testName, StringComparison.OrdinalIgnoreCase)).Count
            Dim oldCount As Integer = RootFolderValidationContext.RootFolderCollection.Where(
                Function(e) e IsNot item AndAlso
                    e.FolderName.Equals(testName, StringComparison.OrdinalIgnoreCase)).Count

            If (newCount + oldCount) > 0 Then
                Return New ValidationResult(String.Format("Es ist bereits ein Container '{0}' vorhanden.", value))
            Else
                ' The file-name rules are only checked once the name is known to be unique.
                Return FileNameHelper.FileNameValidation(value, False, "Bezeichnung")
            End If
        End If
    End Function
End Class


<CustomValidation(GetType(RootFolderCollection), "RootFolderCollectionValidation")> _
Public Class RootFolderCollection
    Inherits ObjectCollection(Of RootFolderItem)

    Public Sub New()
        ' The shared context always points at the most recently constructed collection, so items
        ' validate against that one.
        RootFolderValidationContext.RootFolderCollection = Me
    End Sub

    Private Property Initializing As Boolean = False
    Public Sub Initialize(defaultRootFolderNames As IEnumerable(Of String), existingRootFolderNames As IEnumerable(Of String))
        Me.Initializing = True
        ExistingRootFolders.Clear()
        ' Existing names are kept sorted, and any default name that already exists is left out of
        ' the editable list so it is not offered twice; Contains here uses the default,
        ' case-sensitive string comparison.
        ExistingRootFolders.AddRange(existingRootFolderNames.OrderBy(Function(r) r))
        Me.Clear()
        Me.AddRange(defaultRootFolderNames.Where(Function(r) Not existingRootFolderNames.Contains(r)).OrderBy(Function(r) r).Select(Function(r) New RootFolderItem() With {.FolderName = r}))
        Me.Initializing = False

    End Sub
    Private _ExistingRootFolders As New ObservableCollection(Of String)
    Public ReadOnly Property ExistingRootFolders As ObservableCollection(Of String)
        Get
            Return _ExistingRootFolders
        End Get
    End Property

    Public Function GetRootFolderItems() As IEnumerable(Of String)
        ' Blank rows are skipped, so empty input lines never count as folders.
        Return Me.Where(Function(r As RootFolderItem) Not String.IsNullOrWhiteSpace(r.FolderName)).Select(Function(r As RootFolderItem) r.FolderName)
    End Function
    Public Shared Function RootFolderCollectionValidation(value As RootFolderCollection, context As ValidationContext) As ValidationResult
        ' For example, no named items and two existing folders gives 0 + 2 and passes; only when
        ' both are empty is the error returned.
        If value.GetRootFolderItems.Count + value.ExistingRootFolders.Count <= 0 Then
            Return New ValidationResult("Es muss zumindest ein Container erfasst werden!")
        End If
        Return ValidationResult.Success
    End Function

End Class

Public NotInheritable Class RootFolderValidationContext
    Public Shared Property RootFolderCollection As RootFolderCollection = Nothing
    Private Sub New()
    End Sub
End Class
End Namespace
