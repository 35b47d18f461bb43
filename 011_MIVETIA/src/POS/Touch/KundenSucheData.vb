' Carries the result of a customer search: the matched entries and a separate count figure. The
' caller sets both with no change notification, so bound views are not told when either is
' replaced.
Namespace POS.Touch
Public Class KundenSucheData
    Inherits ObjectBase
    Implements IKundenSucheData

#Region "Fields"

    Private _KundenStammCountInfo As Integer
    ''' <summary>
    ''' Stays Nothing until assigned; KundenStammCountInfo is stored independently and is not
    ''' derived from this sequence.
    ''' </summary>
    Private _KundeSuchergebnis As IEnumerable(Of IKundeSuchergebnis)

#End Region 'Fields

#Region "Properties"

    Public Property KundenStammCountInfo As Integer Implements IKundenSucheData.KundenStammCountInfo
        Get
            Return _KundenStammCountInfo
        End Get
        Set(value As Integer)
            _KundenStammCountInfo = value
        End Set
    End Property

    Public Property KundeSuchergebnis As System.Collections.Generic.IEnumerable(Of IKundeSuchergebnis) Implements IKundenSucheData.KundeSuchergebnis
        Get
            Return _KundeSuchergebnis
        End Get
        Set(value As System.Collections.Generic.IEnumerable(Of IKundeSuchergebnis))
            _KundeSuchergebnis = value
        End Set
    End Property

#End Region 'Properties

End Class
End Namespace
