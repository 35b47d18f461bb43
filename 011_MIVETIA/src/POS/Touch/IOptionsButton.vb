' Option button record with settable ID, Text, Preis, PositionIndex and FunktionsType, plus a
' read-only group selection and its text.
Imports System.Collections.ObjectModel

Namespace POS.Touch
    ''' <summary>
    ''' Bestimmt die einzelnen Options - ButtonTypen in der Datenbank
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IOptionsButton
        Inherits IObjectBase

        Property ID As Long
        Property Text As String
        Property Preis As Decimal
        Property PositionIndex As Integer
        Property Type As FunktionsType

        ReadOnly Property GruppenAuswahl As ObservableCollection(Of IWarengruppenAuswahlItem)
        ReadOnly Property GruppenAuswahlText As String

        ''' <summary>
        ''' The property is read-only, but the List it returns can still be changed in place.
        ''' </summary>
        ReadOnly Property ZuordnungenDataCollection As List(Of IOptionButtonsZuordnungDataItem)

        Sub InitializeAdminMode()

    End Interface
End Namespace
