Imports System.IO
Imports System.Resources

Namespace POS.Touch
    ''' <summary>
    ''' Base of keys and buttons that show a picture: ImageData holds the bytes of the named PNG,
    ''' read from the assembly's WPF resources (POS/Touch/Images/<name>).
    ''' </summary>
    Public MustInherit Class ImageContent
        Inherits MIVETIA.ObjectBase
        Implements IImageContent

        Private ReadOnly _strImageResourceName As String
        Private _bytImageData As Byte()
        Private _booLoaded As Boolean

        Protected Sub New()
            Me.New(Nothing)
        End Sub

        Protected Sub New(ImageResourceName As String)
            _strImageResourceName = ImageResourceName
        End Sub

        Public ReadOnly Property ImageData As Byte() Implements IImageContent.ImageData
            Get
                If Not _booLoaded Then
                    _booLoaded = True
                    _bytImageData = LoadImage(_strImageResourceName)
                End If
                Return _bytImageData
            End Get
        End Property

        Public ReadOnly Property ShowImage As Boolean Implements IImageContent.ShowImage
            Get
                Return Not String.IsNullOrEmpty(_strImageResourceName)
            End Get
        End Property

        ''' <summary>
        ''' The bytes of the named image, or Nothing when no name is given or no such image exists.
        ''' </summary>
        Public Shared Function LoadImage(ImageResourceName As String) As Byte()
            If String.IsNullOrEmpty(ImageResourceName) Then Return Nothing
            Dim objAssembly = GetType(ImageContent).Assembly
            Dim objManager As New ResourceManager(objAssembly.GetName().Name & ".g", objAssembly)
            Using objStream As Stream = objManager.GetStream(("pos/touch/images/" & ImageResourceName).ToLowerInvariant())
                If objStream Is Nothing Then Return Nothing
                Using objMemory As New MemoryStream()
                    objStream.CopyTo(objMemory)
                    Return objMemory.ToArray()
                End Using
            End Using
        End Function

    End Class
End Namespace
