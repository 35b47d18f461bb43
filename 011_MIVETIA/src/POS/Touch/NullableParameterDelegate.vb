Namespace POS.Touch
    ''' <summary>
    ''' A call without parameters, queued on the dispatcher by the views.
    ''' </summary>
    Public Delegate Sub NullableParameterDelegate()
End Namespace
