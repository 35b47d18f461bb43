' Defines the search criteria every query definition shares: creation and modification date ranges
' plus the creating or modifying user. Each From date's attribute names its To counterpart through
' BisProperty, so the To properties carry no attribute of their own.
Imports System.Collections.ObjectModel

Namespace Query

    Public Interface IQueryDefinitionBase
        Inherits IBindingObjectBase


        <SuchParameterAttribute("ErstelldatumInputField", 90, "Erstelldatum", DisplayNameFilter:="Erstellt", BisProperty:="CreatedTo")>
        Property CreatedFrom As Date?
        Property CreatedTo As Date?

        <SuchParameterAttribute("ErstelltVonComboBox", 91, False, "Erstellt von", "UserItems", Sonderfunktion:=Sonderfunktion.Abfrage)>
        Property CreatedBy As String

        <SuchParameterAttribute("AenderungsdatumInputField", 92, "Änderungsdatum", DisplayNameFilter:="Geändert", BisProperty:="ModifiedTo")>
        Property ModifiedFrom As Date?
        Property ModifiedTo As Date?

        <SuchParameterAttribute("GeaendertVonComboBox", 93, False, "Geändert von", "UserItems", Sonderfunktion:=Sonderfunktion.Abfrage)>
        Property ModifiedBy As String

        ''' <summary>
        ''' Both user combo box attributes name UserItems, the read-only list declared here.
        ''' </summary>
        ReadOnly Property UserItems As ReadOnlyObservableCollection(Of String)

        ''' <summary>
        ''' Parameters are identified by their property names, such as CreatedFrom or ModifiedBy.
        ''' </summary>
        Sub SetSelectedParameter(parameterPropertyNames As IEnumerable(Of String))
        Sub ResetSelectedParameter()

    End Interface

End Namespace
