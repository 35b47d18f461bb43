' Lets a PasswordBox take part in binding through two attached properties: Attach subscribes the
' box's PasswordChanged, and Password carries the text. Typing raises PasswordChanged, which
' writes the box's text into Password while a per-box IsUpdating flag is set, so the change
' callback does not write the same text back into the box. A change coming from a binding reaches
' the callback with the flag clear and sets PasswordBox.Password, with the PasswordChanged handler
' detached during the write.
Imports System.Windows
Imports System.Windows.Controls

Public NotInheritable Class PasswordHelper
    ''' <summary>
    ''' An attached property implementation for the <see cref="PasswordBox"/> class that adds support to bind a PasswordBox to a view model password property.
    ''' </summary>
    ''' <remarks>
    ''' Password property behaviors are implemented as a binding with the following minor change:
    '''    1. To avoid re-invocation of value stomping we check against the current value of the DependencyProperty
    ''' </remarks>
    Public Shared ReadOnly PasswordProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Password", GetType(String), GetType(PasswordHelper),
            New FrameworkPropertyMetadata(String.Empty, New PropertyChangedCallback(AddressOf OnPasswordPropertyChanged)))

    ''' <summary>
    ''' Default False; turning it on starts the box-to-property direction.
    ''' </summary>
    Public Shared ReadOnly AttachProperty As DependencyProperty = DependencyProperty.RegisterAttached("Attach", GetType(Boolean), GetType(PasswordHelper), New PropertyMetadata(False, AddressOf Attach))
    ''' <summary>
    ''' Registered without metadata, so it reads False until PasswordChanged sets it.
    ''' </summary>
    Private Shared ReadOnly IsUpdatingProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsUpdating", GetType(Boolean), GetType(PasswordHelper))
    Public Shared Sub SetAttach(dp As DependencyObject, value As Boolean)
        dp.SetValue(AttachProperty, value)
    End Sub
    Public Shared Function GetAttach(dp As DependencyObject) As Boolean
        Return CBool(dp.GetValue(AttachProperty))
    End Function

    Public Shared Function GetPassword(dp As DependencyObject) As String

        Return DirectCast(dp.GetValue(PasswordProperty), String)
    End Function

    Public Shared Sub SetPassword(dp As DependencyObject, value As String)
        dp.SetValue(PasswordProperty, value)
    End Sub

    Private Shared Function GetIsUpdating(dp As DependencyObject) As Boolean

        Return CBool(dp.GetValue(IsUpdatingProperty))
    End Function

    Private Shared Sub SetIsUpdating(dp As DependencyObject, value As Boolean)

        dp.SetValue(IsUpdatingProperty, value)
    End Sub

    Private Shared Sub OnPasswordPropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)


        ' Assumes the target is a PasswordBox. The handler is removed first so that writing
        ' Password here does not raise PasswordChanged back into the property, and it is
        ' subscribed again at the end whatever Attach holds.
        Dim passwordBoxVar = TryCast(sender, PasswordBox)
        RemoveHandler passwordBoxVar.PasswordChanged, AddressOf PasswordChanged

        ' When the flag is set, the new value came from the box itself, so the box is left as it
        ' is.
        If Not GetIsUpdating(passwordBoxVar) Then

            passwordBoxVar.Password = DirectCast(e.NewValue, String)
        End If
        AddHandler passwordBoxVar.PasswordChanged, AddressOf PasswordChanged


    End Sub


    Private Shared Sub Attach(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)


        Dim passwordBoxVar = TryCast(sender, PasswordBox)

        If passwordBoxVar Is Nothing Then
            Return
        End If

        ' An old value of True removes the handler and a new value of True adds it, keeping at
        ' most one subscription as Attach is toggled.
        If CBool(e.OldValue) Then

            RemoveHandler passwordBoxVar.PasswordChanged, AddressOf PasswordChanged
        End If

        If CBool(e.NewValue) Then

            AddHandler passwordBoxVar.PasswordChanged, AddressOf PasswordChanged
        End If


    End Sub


    Private Shared Sub PasswordChanged(sender As Object, e As RoutedEventArgs)


        Dim passwordBox As PasswordBox = TryCast(sender, PasswordBox)
        ' IsUpdating brackets SetPassword so the resulting property-changed callback skips writing
        ' back into the box.
        SetIsUpdating(passwordBox, True)
        SetPassword(passwordBox, passwordBox.Password)
        SetIsUpdating(passwordBox, False)


    End Sub

End Class
