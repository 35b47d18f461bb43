' Provides bindable WPF commands whose availability, visibility and default status are exposed as
' notifying properties. CommandBase ties CanExecute to Enabled and raises CanExecuteChanged
' whenever Enabled is set, while IsBusy drives Enabled. Command wraps a parameterless Action with
' a title and image; Command(Of T) casts the parameter and passes it to a typed action. Both
' record the last parameter in Parameter before invoking.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Public MustInherit Class CommandBase : Implements ICommand, INotifyPropertyChanged

    Private _booIsBusy As Boolean = False
    Private _objVisibility As Visibility = Visibility.Visible
    Private _booEnabled As Boolean = True
    Private _booIsDefault As Boolean = False

    Public Sub New()
    End Sub

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    ''' <summary>
    ''' The parameter is ignored; availability depends only on Enabled.
    ''' </summary>
    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return Enabled
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(<CallerMemberName> Optional PropertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub


    Public Property IsBusy As Boolean
        Get
            Return _booIsBusy
        End Get
        Set(value As Boolean)
            _booIsBusy = value
            OnPropertyChanged(NameOf(IsBusy))
            ' Busy always disables and idle always enables, so setting IsBusy to False overrides
            ' an earlier Enabled = False.
            If _booIsBusy Then
                Enabled = False
            Else
                Enabled = True
            End If
        End Set
    End Property

    Public Property Visibility As Visibility
        Get
            Return _objVisibility
        End Get
        Set(value As Visibility)
            _objVisibility = value
            OnPropertyChanged(NameOf(Visibility))
        End Set
    End Property

    Public Property Enabled As Boolean
        Get
            Return _booEnabled
        End Get
        Set(value As Boolean)
            _booEnabled = value
            OnPropertyChanged(NameOf(Enabled))
            ' Raised on every set, even when the value does not change, so bound controls query
            ' CanExecute again each time.
            RaiseEvent CanExecuteChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsDefault As Boolean
        Get
            Return _booIsDefault
        End Get
        Set(value As Boolean)
            _booIsDefault = value
            OnPropertyChanged(NameOf(IsDefault))
        End Set
    End Property

    Public MustOverride Sub Execute(parameter As Object) Implements ICommand.Execute

End Class

''' <summary>
''' Runs a parameterless action; the command parameter of the last Execute is kept in Parameter.
''' </summary>
Public Class Command : Inherits CommandBase

    ''' <summary>
    ''' Overwritten on every Execute before the action runs, so the action can read the current
    ''' parameter.
    ''' </summary>
    Public Property Parameter As Object

    Private _objAction As Action = Nothing
    Public Sub New(Action As Action)
        _objAction = Action
    End Sub
    Public Sub New(Action As Action, Text As String, Image As ImageSource)
        Me.New(Text, Image)
        _objAction = Action
    End Sub
    ''' <summary>
    ''' Leaves the action Nothing, so Execute only records the parameter; Command(Of T) chains to
    ''' this constructor and keeps its own typed action.
    ''' </summary>
    Public Sub New(Text As String, Image As ImageSource)
        Titel = Text
        Me.Image = Image
    End Sub
    Public Overrides Sub Execute(parameter As Object)
        Me.Parameter = parameter
        If _objAction IsNot Nothing Then
            _objAction.Invoke
        End If
    End Sub

    Private _action As Object
    Private _text As String
    Private _image As ImageSource
    Private _objImage As ImageSource

    Public Property Image As ImageSource
        Get
            Return _objImage
        End Get
        Set(value As ImageSource)
            _objImage = value
            OnPropertyChanged(NameOf(Image))
        End Set
    End Property

    Private _strTitel As String = String.Empty
    Public Property Titel As String
        Get
            Return _strTitel
        End Get
        Set(value As String)
            _strTitel = value
            OnPropertyChanged(NameOf(Titel))
        End Set
    End Property

End Class

Public Class Command(Of T) : Inherits Command

    ''' <summary>
    ''' Shadows the base class's private field; with Command(Of T) the base action stays Nothing,
    ''' because only the base constructor that takes text and an image is called.
    ''' </summary>
    Private _objAction As Action(Of T) = Nothing
    Public Sub New(Action As Action(Of T))
        Me.New(Action, String.Empty, Nothing)
    End Sub
    Public Sub New(Action As Action(Of T), Text As String, Image As ImageSource)
        MyBase.New(Text, Image)
        _objAction = Action
    End Sub
    Public Overrides Sub Execute(parameter As Object)
        Me.Parameter = parameter
        If _objAction IsNot Nothing Then
            ' DirectCast throws InvalidCastException when the parameter is not a T, for example a
            ' String passed to a Command(Of Integer).
            _objAction.Invoke(DirectCast(parameter, T))
        End If
    End Sub

End Class
