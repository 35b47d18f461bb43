Namespace POS.Touch
''' <summary>
''' Module flags. Both start False and change only through their setters.
''' </summary>
Public Class FaktModule
    Inherits ObjectBase
    Implements IModule

    ''' <summary>
    ''' Backing field for BasicKassa; callers that hold the object as IModule reach it through that
    ''' interface's member.
    ''' </summary>
    Private _booBasicKassa As Boolean = False
    Private _booErweitertesModul As Boolean = False

    Public Property BasicKassa As Boolean Implements IModule.BasicKassa
        Get
            Return Me._booBasicKassa
        End Get
        Set(ByVal value As Boolean)
            ' Hands the field and the property's name as a literal to SetProperty instead of
            ' assigning here, so the literal must follow any rename.
            SetProperty(Me._booBasicKassa, value, "BasicKassa")
        End Set
    End Property

    Public Property ErweitertesModul As Boolean Implements IModule.ErweitertesModul
        Get
            Return Me._booErweitertesModul
        End Get
        Set(ByVal value As Boolean)
            ' Same pattern as BasicKassa, with this property's own name.
            SetProperty(Me._booErweitertesModul, value, "ErweitertesModul")
        End Set
    End Property

End Class
End Namespace
