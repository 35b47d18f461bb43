Namespace List
''' <summary>
''' Describes one column to be created in a custom list. Setting Title also derives the internal
''' name used in the schema.
''' </summary>
Public Class FieldDefinition
    ''' <summary>
    ''' Prefix put in front of every internal name and every custom ShowField.
    ''' </summary>
    Friend Const PrefixFieldInternalName As String = "maxx_"

    Private _internalName As String = Nothing
    Private _title As String = Nothing


    ''' <summary>
    ''' Returns the same value as InternalName.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return _internalName
        End Get
    End Property

    ''' <summary>
    ''' Interner Feldname des neuen Feldes
    ''' </summary>
    Public ReadOnly Property InternalName As String
        Get
            Return _internalName
        End Get
    End Property

    ''' <summary>
    ''' Titel des neuen Feldes
    ''' </summary>
    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            _title = value
            ' The internal name is recomputed on every Title assignment. It stays Nothing until
            ' Title is first set.
            _internalName = CreateInternalName(value)
        End Set
    End Property

    ''' <summary>
    ''' Prefixes the title, then replaces German umlauts and ß with ASCII spellings, keeping case.
    ''' For example, "Größe" becomes "maxx_Groesse" and "Übersicht" becomes "maxx_Uebersicht". Other
    ''' characters are left unchanged. A Nothing title yields just "maxx_".
    ''' </summary>
    Private Function CreateInternalName(value As String) As String
        Dim name = String.Format("{0}{1}", PrefixFieldInternalName, value)
        If name.Contains("ä") Then name = name.Replace("ä", "ae")
        If name.Contains("ö") Then name = name.Replace("ö", "oe")
        If name.Contains("ü") Then name = name.Replace("ü", "ue")

        If name.Contains("Ä") Then name = name.Replace("Ä", "Ae")
        If name.Contains("Ö") Then name = name.Replace("Ö", "Oe")
        If name.Contains("Ü") Then name = name.Replace("Ü", "Ue")

        If name.Contains("ß") Then name = name.Replace("ß", "ss")

        Return name
    End Function

    ''' <summary>
    ''' Feldtyp des neuen Feldes
    ''' </summary>
    Public Property Type As FieldType

    ''' <summary>
    ''' Maximale Länge des Textfeldes (<see cref="FieldType.Text"/>) in Zeichen.
    ''' <para><b>Hinweis: </b>
    ''' Zwingend notwendig bei <see cref="FieldType.Text"/>.</para>
    ''' </summary>
    Public Property MaxLength As Integer?

    ''' <summary>
    ''' Anzahl der Zeilen des Mehrzeiliges Textfeldes (<see cref="FieldType.TextMultipleLines"/>).
    ''' <para><b>Hinweis: </b>
    ''' Zwingend notwendig bei <see cref="FieldType.TextMultipleLines"/>.</para>
    ''' </summary>
    Public Property NumberOfLines As Integer?

    ''' <summary>
    ''' Anzahl der Dezimalstellen für die Felder <see cref="FieldType.Number"/> oder <see cref="FieldType.Currency"/>.
    ''' </summary>
    Public Property Decimals As Integer?

    ''' <summary>
    ''' Pflichtfeld (True) oder Optionales Feld (False).
    ''' <para><b>Hinweis: </b>
    ''' Standardmäßig ist <see cref="Required"/> = False.</para>
    ''' </summary>
    Public Property Required As Boolean = False

    ''' <summary>
    ''' Versteckt das Feld
    ''' <para><b>Hinweis: </b>
    ''' Standardmäßig ist <see cref="Hidden"/> = False.</para>
    ''' </summary>
    Public Property Hidden As Boolean = False

    ''' <summary>
    ''' Fügt das Feld zur Standardansicht hinzu.
    ''' <para><b>Hinweis: </b>
    ''' Standardmäßig ist <see cref="AddToDefaultView"/> = False.</para>
    ''' <para><b>Hinweis: </b>
    ''' Wird bei Nachschlagefeld (<see cref="FieldType.Reference"/>, <see cref="FieldType.ReferenceMulti"/>)
    ''' nicht berücksichtigt.</para>
    ''' </summary>
    Public Property AddToDefaultView As Boolean = False

    ''' <summary>
    ''' Titel der Liste, der die das Nachschlagefeld (<see cref="FieldType.Reference"/> oder <see cref="FieldType.ReferenceMulti"/>)
    ''' referenzeirt werden soll.
    ''' <para><b>Hinweis: </b>
    ''' Zwingend notwendig bei <see cref="FieldType.Reference"/> und <see cref="FieldType.ReferenceMulti"/>.</para>
    ''' </summary>
    Public Property ForeignListTitel As String = Nothing

    ''' <summary>
    ''' Feldname des Feldes der Fremdliste, dessen Wert als Auswahl für das Nachschlagefeld (<see cref="FieldType.Reference"/>
    ''' oder <see cref="FieldType.ReferenceMulti"/>) angezeigt werden soll.
    ''' <para><b>Hinweis: </b>
    ''' Zwingend notwendig bei <see cref="FieldType.Reference"/> und <see cref="FieldType.ReferenceMulti"/>.
    ''' </para>
    ''' </summary>
    Public Property ForeignListSystemField As String = Nothing

    ''' <summary>
    ''' Used for ShowField only when ForeignListSystemField is empty, and is written with
    ''' PrefixFieldInternalName in front.
    ''' </summary>
    Public Property ForeignListCustomField As String = Nothing

    ''' <summary>
    ''' Feld im Editierformular anzeigen.
    ''' <para><b>Hinweis: </b>
    ''' Standardmäßig ist <see cref="ShowInEditForm"/> = True</para>
    ''' <para><b>Hinweis: </b>
    ''' Wird bei Nachschlagefeld (<see cref="FieldType.Reference"/>, <see cref="FieldType.ReferenceMulti"/>)
    ''' nicht berücksichtigt.</para>
    ''' </summary>
    Public Property ShowInEditForm As Boolean = True

    ''' <summary>
    ''' Feld im neuen Formular anzeigen.
    ''' <para><b>Hinweis: </b>
    ''' Standardmäßig ist <see cref="ShowInNewForm"/> = True</para>
    ''' <para><b>Hinweis: </b>
    ''' Wird bei Nachschlagefeld (<see cref="FieldType.Reference"/>, <see cref="FieldType.ReferenceMulti"/>)
    ''' nicht berücksichtigt.</para>
    ''' </summary>
    Public Property ShowInNewForm As Boolean = True

    ''' <summary>
    ''' Erstellt einen Indexspalte um nur nur eindeutige Einträge des Feldes zuzulassen.
    ''' <para><b>Hinweis: </b>
    ''' Standardmäßig ist <see cref="EnforceUniqueValues"/> = False.</para>
    ''' <para><b>Hinweis: </b>
    ''' Wird bei Nachschlagefeld (<see cref="FieldType.Reference"/>) nicht berücksichtigt.</para>
    ''' </summary>
    Public Property EnforceUniqueValues As Boolean = False

    ''' <summary>
    ''' Fügt der Spalte einen indexspalte hinzu und lässt sie durchsuchbar.
    ''' <para><b>Hinweis: </b>
    ''' Standardmäßig ist <see cref="Indexed"/> = False.</para>
    ''' <para><b>Hinweis: </b>
    ''' Wird ignoriert, wenn <see cref="EnforceUniqueValues"/> = True.</para>
    ''' <para><b>Hinweis: </b>
    ''' Wird bei Nachschlagefeld (<see cref="FieldType.Reference"/>) nicht berücksichtigt.</para>
    ''' </summary>
    Public Property Indexed As Boolean = False

    ''' <summary>
    ''' When set, the schema marks this field ReadOnly and emits a FieldRef, which requires the
    ''' caller to pass the matching server field.
    ''' </summary>
    Public Property ReferenceField As FieldDefinition = Nothing

    ''' <summary>
    ''' Created once and exposed directly. Callers add choices to this list but cannot replace it.
    ''' It must be non-empty for FieldType.Choice.
    ''' </summary>
    Private _ChoiceElements As New List(Of String)
    Public ReadOnly Property ChoiceElements As List(Of String)
        Get
            Return _ChoiceElements
        End Get
    End Property

    ''' <summary>
    ''' Standardauswahl. Ungültiger Wert wird ignoriert. Standard: Erster Wert für <see cref="ChoiceElements"/>
    ''' </summary>
    Public Property DefaultChoiceElement As String

    ''' <summary>
    ''' Maps to the schema Type attribute. TextMultipleLines becomes Note, Reference becomes Lookup,
    ''' and PeopleAndGroups becomes User. Any value not listed throws.
    ''' </summary>
    Friend Function GetTypeXml() As String
        Select Case Type
            Case FieldType.Boolean
                Return "Boolean"
            Case FieldType.DateTime
                Return "DateTime"
            Case FieldType.Guid
                Return "Guid"
            Case FieldType.Number
                Return "Number"
            Case FieldType.Integer
                Return "Integer"
            Case FieldType.Text
                Return "Text"
            Case FieldType.TextMultipleLines
                Return "Note"
            Case FieldType.Reference
                Return "Lookup"
            Case FieldType.ReferenceMulti
                Return "LookupMulti"
            Case FieldType.Choice
                Return "Choice"
            Case FieldType.PeopleAndGroups
                Return "User"
            Case Else
                Throw New InvalidOperationException(String.Format("GetTypeXml for Type '{0}' not allowed.", Type))
        End Select
    End Function

End Class
End Namespace
