' Builds the set of account slots allowed by a license: the given names sorted, then empty slots
' until the licensed user count is reached. Each user keeps a reference back to this collection
' for its duplicate check, and the collection-level check rejects more named users than the
' license allows.
Imports System.ComponentModel.DataAnnotations
Imports MIVETIA.MaxxClient.DataContracts

Namespace Management.User
<CustomValidation(GetType(MaxxUserCollection), "MaxxUserCollectionValidation")> _
Public Class MaxxUserCollection
    Inherits ObjectCollection(Of MaxxUser)
    Public Sub New(userNames As IEnumerable(Of String), license As LicenseInfo)
        _License = license
        If userNames?.Count > 0 Then
            Dim userList As List(Of String) = userNames.OrderBy(Function(user) user).ToList
            ' Indexes are 1-based positions in the sorted list; a repeated name gets the index of
            ' its first occurrence.
            Me.AddRange(userList.Select(Function(userName) New MaxxUser(userList.IndexOf(userName) + 1, Me) With {.Name = userName}))
        End If

        ' E.g. 2 names with UsersCount 5 yields slots 1 and 2 named and 3 to 5 empty; with more
        ' names than allowed, nothing is added.
        Do While Me.Count < license.UsersCount
            Me.Add(New MaxxUser(Me.Count + 1, Me))
        Loop
    End Sub

    Private _License As LicenseInfo = Nothing
    Public ReadOnly Property License As LicenseInfo
        Get
            Return _License
        End Get
    End Property

    Public Function GetUserNames() As IEnumerable(Of String)
        Return Me.Where(Function(user As MaxxUser) Not String.IsNullOrWhiteSpace(user.Name)).Select(Function(user As MaxxUser) user.Name)
    End Function
    Public Shared Function MaxxUserCollectionValidation(value As MaxxUserCollection) As ValidationResult
        ' Empty slots are not counted, so only named users are compared with the licensed count.
        If value.GetUserNames.Count > value.License.UsersCount Then
            Return New ValidationResult("Speichern nicht möglich, da mehr Benutzer existieren als mit Ihrer Lizenz erlaubt sind.")
        End If
        Return ValidationResult.Success
    End Function
End Class

End Namespace
