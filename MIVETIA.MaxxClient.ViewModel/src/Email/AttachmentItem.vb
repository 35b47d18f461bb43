' Wraps one Outlook attachment for display and selection in a bound list. The name comes straight
' from the attachment, selection changes go through the base class's SetProperty, and Save writes
' the attachment's file to the given path.
Imports Microsoft.Office.Interop.Outlook
Imports MIVETIA

Namespace Email
    Public Class AttachmentItem
        Inherits BindingObjectBase

        Private _attachment As Attachment
        ''' <summary>
        ''' Starts True, so each attachment begins selected until the user clears it.
        ''' </summary>
        Private _isSelected As Boolean = True

        Public Sub New(attachment As Attachment)
            _attachment = attachment

        End Sub

        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                SetProperty(_isSelected, value, NameOf(IsSelected))
            End Set
        End Property

        Public Sub Save(path As String)
            _attachment.SaveAsFile(path)
        End Sub

        Public ReadOnly Property DisplayName As String
            Get
                Return _attachment.DisplayName
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return _attachment.DisplayName
        End Function
    End Class

End Namespace
