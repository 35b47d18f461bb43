''' <summary>
''' An HTML file shown in the browser view, such as a mail body that MsgReader extracted.
''' </summary>
Public Class WebViewModel
    Inherits DocumentContentViewModelBase

    Private _htmlFile As String
    Public Property HtmlFile As String
        Get
            Return _htmlFile
        End Get
        Set(value As String)
            SetProperty(_htmlFile, value)
        End Set
    End Property
End Class

''' <summary>
''' A plain text file, read when the model is built.
''' </summary>
Public Class TextViewModel
    Inherits DocumentContentViewModelBase

    Private Sub New(text As String)
        _Text = text
    End Sub

    Private ReadOnly _Text As String
    Public ReadOnly Property Text As String
        Get
            Return _Text
        End Get
    End Property

    ''' <summary>Reads the file; a byte order mark decides its encoding, else UTF-8.</summary>
    Public Shared Function CreateTextViewModel(path As String) As TextViewModel
        Return New TextViewModel(IO.File.ReadAllText(path))
    End Function
End Class
