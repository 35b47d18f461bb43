' Immutable taxonomy keyword that pairs a term Guid with a display name and a deleted flag; the
' values are set only through the constructors and exposed read-only, and ToString yields the
' name.
Imports MIVETIA.Base

Namespace Taxonomy
    Public Class KeywordItem
        Inherits ObjectBase

        Private _TermGuid As Guid = Nothing
        Private _Name As String = Nothing
        ''' <summary>
        ''' Stays False when the two-argument constructor is used.
        ''' </summary>
        Private _IsDeleted As Boolean = False
#Region "Properties"

        ''' <summary>
        ''' Chains to the two-argument constructor first, then records the deleted flag.
        ''' </summary>
        Public Sub New(termGuid As Guid, name As String, isDeleted As Boolean)
            Me.New(termGuid, name)
            _IsDeleted = isDeleted
        End Sub


        Public Sub New(termGuid As Guid, name As String)
            _TermGuid = termGuid
            _Name = name
        End Sub

#End Region

#Region "Methods"

        Public ReadOnly Property TermGuid As Guid
            Get
                Return _TermGuid
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public ReadOnly Property IsDeleted As Boolean
            Get
                Return _IsDeleted
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing when the item was built with a null name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function

#End Region

    End Class
End Namespace
