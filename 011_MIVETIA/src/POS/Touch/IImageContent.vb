' Base for items that carry raw ImageData bytes and a ShowImage flag.
Namespace POS.Touch
    Public Interface IImageContent
        Inherits IObjectBase

        ReadOnly Property ImageData As Byte()

        ReadOnly Property ShowImage As Boolean

    End Interface
End Namespace
