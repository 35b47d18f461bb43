Namespace POS.Touch
    Public Interface IEinstellungenDrucker
        Inherits IObjectBase

        ''' <summary>
        ''' BreiteGesamt below belongs to this printer; change the two together.
        ''' </summary>
        Property Druckername As String
        ''' <summary>
        ''' Breite des Bons für Druckername
        ''' </summary>
        ''' <remarks></remarks>
        Property BreiteGesamt As Long

    End Interface
End Namespace
