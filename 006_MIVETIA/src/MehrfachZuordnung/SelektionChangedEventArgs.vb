' Immutable event data describing one item's selection change: the item plus its selected and
' excluded flags, all fixed at construction and exposed read-only. The collection passes these
' arguments on unchanged when it relays a wrapper's SelektionChanged.
Imports System.ComponentModel

Namespace MehrfachZuordnung
  Public Class SelektionChangedEventArgs(Of TItem As IObjectBase)
    Inherits EventArgs

    Public Sub New(ByVal Selektiert As Boolean, ByVal Exkludiert As Boolean, ByVal item As TItem)
      _booSelektiert = Selektiert
      _booExkludiert = Exkludiert
      _objItem = item
    End Sub

    Private _objItem As TItem
    Public ReadOnly Property Item As TItem
      Get
        Return _objItem
      End Get
    End Property

    Private _booSelektiert As Boolean
    Public ReadOnly Property Selektiert As Boolean
      Get
        Return _booSelektiert
      End Get
    End Property

    Private _booExkludiert As Boolean
    Public ReadOnly Property Exkludiert As Boolean
      Get
        Return _booExkludiert
      End Get
    End Property
  End Class
End Namespace
