' Represents one editable account slot in a MaxxUserCollection. Its name check compares against
' the other slots of the owning collection passed to the constructor. It identifies itself by the
' Index it was given there rather than by reference.
Imports System.ComponentModel.DataAnnotations

Namespace Management.User
Public Class MaxxUser
    Inherits ObjectBase

    Friend Sub New(Index As Integer, userCollection As MaxxUserCollection)
        _Index = Index
        _UserCollection = userCollection
    End Sub

    Private _strName As String = String.Empty
    <CustomValidation(GetType(MaxxUser), "MaxxUserNameValidation")> _
    <DataAnnotations.MIVETIAStringLength(100, "Office 365 Konto")> _
    <UserName(ErrorMessage:="Office 365 Konto ungültig.")>
    Public Property Name As String
        Get
            Return _strName
        End Get
        Set(value As String)
            SetProperty(_strName, value, NameOf(Name))
        End Set
    End Property

    ''' <summary>
    ''' This is the 1-based position assigned by the owning collection, and it is what the duplicate
    ''' check uses to skip this user.
    ''' </summary>
    Private _Index As Integer
    Public ReadOnly Property Index As Integer
        Get
            Return _Index
        End Get
    End Property
    Private _UserCollection As MaxxUserCollection = Nothing
    Private ReadOnly Property UserCollection As MaxxUserCollection
        Get
            Return _UserCollection
        End Get
    End Property

    Public Shared Function MaxxUserNameValidation(value As String, context As ValidationContext) As ValidationResult
        Dim Name As String = value

        Dim user As MaxxUser = context.ObjectInstance
        ' Only non-blank names count, compared culture-invariantly without regard to case; a blank
        ' value therefore never finds a duplicate.
        Dim newCount As Integer = user.UserCollection.Where(
            Function(e) Not String.IsNullOrWhiteSpace(e.Name) AndAlso e.Name.Equals(Name, StringComparison.InvariantCultureIgnoreCase) And Not e.Index = user.Index).Count
        If newCount > 0 Then
            Return New ValidationResult(String.Format("Es ist bereits ein Office 365 Konto '{0}' vorhanden.", value))
        Else
            Return ValidationResult.Success
        End If
    End Function
End Class
End Namespace
