Namespace ViewModel
''' <remarks>
''' The value must be supplied by attachments to 
''' json string by calling MVConvert.SerializeOrEmpty(..)!
''' </remarks>
Public Enum EmailAddOption
    ''' <summary>
    ''' These are bit values: AddEmail = 1 and AddAttachements = 2, so both together give 3. The
    ''' value is stored as an integer, so renumbering changes saved settings.
    ''' </summary>
    None = 0
    AddEmail = 1 << 0
    AddAttachements = 1 << 1
End Enum

''' <summary>
''' The enum, which controls the CopyProperties.
''' </summary>
Public Enum PropertiesOption
    None
    SingleDocument
    AllDocuments
    CopyProperties
End Enum

''' <summary>
''' The enum, which controls the documents modifications.
''' </summary>
Public Enum DocumentsChangedAction
    None
    Added
    Deleted
    Modified
End Enum

''' <summary>
''' The enum, which controls selection mode. Single is the name the views use for SingleDocument.
''' PdfInWindowsTemp, which the host control sets, selects like MultiDocument; opened documents
''' are written to the temp folder and shown by the system's viewer.
''' </summary>
Public Enum SelectionMode
    None
    SingleDocument
    MultiDocument
    [Single] = SingleDocument
    PdfInWindowsTemp
End Enum
End Namespace
