''' <summary>
''' Per-grid variant of PrintDefaultColumnAttribute, and AllowMultiple lets one property carry an
''' instance for each grid name. Each constructor forwards its print arguments to the matching base
''' overload, then stores the grid name through Initialize; the name is read back through GridName.
''' </summary>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=True)> _
Public NotInheritable Class CustomPrintDefaultColumnAttribute
    Inherits PrintDefaultColumnAttribute


    Public Sub New(ByVal GridName As String, ByVal Width As Integer, ByVal CanContainHTMLContent As Boolean)
        MyBase.New(Width, CanContainHTMLContent)
        Call Initialize(GridName)
    End Sub

    ''' <summary>
    ''' The Fill overload of the base leaves Width at 0.
    ''' </summary>
    Public Sub New(ByVal GridName As String, ByVal Fill As Boolean, ByVal CanContainHTMLContent As Boolean)
        MyBase.New(Fill, CanContainHTMLContent)
        Call Initialize(GridName)
    End Sub


    ''' <summary>
    ''' The argument types select the base overload. A String third argument sets ColumnName, while
    ''' a Boolean third argument (next overload) sets WordWrap.
    ''' </summary>
    Public Sub New(ByVal GridName As String, ByVal Width As Integer, ByVal ColumnName As String, ByVal CanContainHTMLContent As Boolean)
        MyBase.New(Width, ColumnName, CanContainHTMLContent)
        Call Initialize(GridName)
    End Sub

    Public Sub New(ByVal GridName As String, ByVal Width As Integer, ByVal WordWrap As Boolean, ByVal CanContainHTMLContent As Boolean)
        MyBase.New(Width, WordWrap, CanContainHTMLContent)
        Call Initialize(GridName)
    End Sub

    Public Sub New(ByVal GridName As String, ByVal Width As Integer, ByVal WordWrap As Boolean, ByVal Fill As Boolean, ByVal CanContainHTMLContent As Boolean)
        MyBase.New(Width, WordWrap, Fill, CanContainHTMLContent)
        Call Initialize(GridName)
    End Sub


    Public Sub New(ByVal GridName As String, ByVal Width As Integer, ByVal ColumnName As String, ByVal WordWrap As Boolean, ByVal Fill As Boolean, ByVal CanContainHTMLContent As Boolean)
        MyBase.New(Width, ColumnName, WordWrap, Fill, CanContainHTMLContent)
        Call Initialize(GridName)
    End Sub


    Private _strGridName As String
    Public ReadOnly Property GridName() As String
        Get
            Return _strGridName
        End Get
    End Property

    ''' <summary>
    ''' Shared by all six constructors, so the grid name is stored in one place after the base
    ''' constructor has run.
    ''' </summary>
    Private Sub Initialize(ByVal GridName As String)
        _strGridName = GridName
    End Sub

End Class
