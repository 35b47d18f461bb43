' Wraps one SharePoint list item that has a Title column and, when the list definition enables it,
' a reference-id column. Existing items come in through FromSPListItem, which reads both columns
' after the base constructor has loaded the system and definition fields. New items are built from
' the target List. That List is kept so CreateNewSPListItem can add the item when the base update
' finds no SPListItem yet. On save, the base fields are written first, then RefId and Title.
Imports Microsoft.SharePoint.Client

Namespace List
    Public Class CustomListItem
        Inherits ListItemBase

#Region "Internal Properties"

        ''' <summary>
        ''' Set only by the list-based constructor; it stays Nothing for items wrapped from an
        ''' existing ListItem, which already have an SPListItem.
        ''' </summary>
        Private _SPList As Microsoft.SharePoint.Client.List = Nothing
        Private ReadOnly Property SPList As Microsoft.SharePoint.Client.List
            Get
                Return _SPList
            End Get
        End Property

#End Region

#Region "Public Properties"

        Private _Title As String

        ''' <summary>
        ''' Activity: Titel
        ''' </summary>
        Public Property Title As String
            Get
                Return _Title
            End Get
            Set(value As String)
                _Title = value
            End Set
        End Property

        Private _RefId As Integer?

        ''' <summary>
        ''' Aktivität: Propertyname für Referenzkennung 
        ''' </summary>
        Public Property RefId As Integer?
            Get
                Return _RefId
            End Get
            Set(value As Integer?)
                _RefId = value
            End Set
        End Property

#End Region

#Region "Constructor"

        Friend Shared Function FromSPListItem(listItem As ListItem, listDefinition As ListDefinitionBase) As CustomListItem
            Return New CustomListItem(listItem, listDefinition)
        End Function

        Friend Sub New(list As Microsoft.SharePoint.Client.List, listDefinition As ListDefinitionBase)
            MyBase.New(listDefinition)

            _SPList = list
        End Sub

        ''' <summary>
        ''' Erzeuge ein Custom-List-Objekt, welches die gegebene ListItem kapselt.
        ''' </summary>
        ''' <param name="listItem"></param>
        ''' <param name="listDefinition"></param>
        ''' <remarks>Use only from within the list assembly, as: CustomListItem.FromSPListItem()</remarks>
        Private Sub New(listItem As ListItem, listDefinition As ListDefinitionBase)
            ' The base constructor sets SPListItem, Id and the dates and copies every definition
            ' field, so SPListItem can be read from here on.
            MyBase.New(listItem, listDefinition)

            ' Setze "benutzerdefinierte" Eigenschaften
            ' Hänge bitte hier die benutzerdefinierten Eigenschaften ab
            Title = SPListItem("Title").ToString

            Dim referenceId As Integer
            ' RefId stays Nothing when the list does not use reference ids or the stored value
            ' does not parse as an integer.
            If listDefinition.UseReferenceId AndAlso
                Integer.TryParse(System.Convert.ToString(SPListItem(ListDefinitionBase.FieldDefinitionReferenceId.Name)), referenceId) Then
                Me.RefId = referenceId
            End If
        End Sub

        Private Sub New()
            ' Passes no list definition; it is called only to build the shared Empty instance.
            MyBase.New(Nothing)
        End Sub

#End Region

#Region "Public Methods"

        Friend Overrides Function CreateNewSPListItem() As ListItem
            Return SPList.AddItem(New ListItemCreationInformation)
        End Function

        Protected Overrides Sub UpdateSPListItemFieldValues()
            ' Must run first: the base call creates the SPListItem through CreateNewSPListItem
            ' when none exists, so the assignments below have a target.
            MyBase.UpdateSPListItemFieldValues()

            ' Update benutzerdefinierte Felder der ListItem
            '   Hänge bitte hier die benutzerdefinierten Eigenschaften an ("Spalten") an
            If ListDefinition.UseReferenceId Then SPListItem(ListDefinitionBase.FieldDefinitionReferenceId.Name) = RefId
            SPListItem("Title") = Title
        End Sub

#End Region

        Private Shared _Empty As CustomListItem = New CustomListItem
        Public Shared ReadOnly Property Empty As CustomListItem
            Get
                Return _Empty
            End Get
        End Property

    End Class

End Namespace
