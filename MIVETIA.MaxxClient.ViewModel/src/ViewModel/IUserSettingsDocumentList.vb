Namespace ViewModel
''' <summary>
''' EmailAddOption holds the integer of an EmailAddOption member; the nullable types keep an unset
''' value distinct from False or 0.
''' </summary>
Public Interface IUserSettingsDocumentList
    ''' <remarks>
    ''' Benötigt um beim nächsten Aufruf OnDelte zu füllen.
    ''' </remarks>
    Property DeleteSourceFileIsChecked As Boolean?

    ''' <remarks>
    ''' Der Wert entspricht dem Member von <see cref="EmailAddOption"/>.
    ''' </remarks>
    Property EmailAddOption As Integer?

    ''' <remarks>
    ''' Benötigt um beim nächsten Aufruf OnMaxxboxxSettings zu füllen.
    ''' </remarks>
    Property MaxxBoxxSettingJsonString As String

End Interface
End Namespace
