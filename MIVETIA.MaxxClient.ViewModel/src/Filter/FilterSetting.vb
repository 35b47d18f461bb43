' Describes which properties of a data type can be used as filter columns. A property qualifies
' when it carries SuchParameterAttribute, found on the type itself or on any interface it
' implements. FilterSetting collects one ParameterSetting per such property, ordered by the
' attribute's OrderNumber, and exposes them read-only. Callers then toggle selection and
' visibility by property name. RefreshFilterSetting only raises an event for listeners to react
' to.
Imports MIVETIA.MaxxClient.Email
Imports System.Runtime.CompilerServices

Namespace Filter
''' <summary>
''' Carries just a property name, matched case-sensitively against ParameterSetting.Name.
''' </summary>
Public Structure UserFilterSetting
    Public Property Name As String
End Structure

Public Class ParameterSetting
    Inherits ObjectBase

    ''' <summary>
    ''' Name and BindingPath are both the property name. First() requires the attribute to be
    ''' present, which SearchAvailableColumns guarantees by filtering on it.
    ''' </summary>
    Friend Sub New(ByVal propertyInfo As Reflection.PropertyInfo)
        Me._ParameterDataType = propertyInfo.PropertyType
        Me._Name = propertyInfo.Name
        Me._BindingPath = propertyInfo.Name
        Me._ParameterAttribute = CType((propertyInfo.GetCustomAttributes(GetType(SuchParameterAttribute), True).First()), SuchParameterAttribute)

        ' Uses DisplayNameFilter when it is non-empty, otherwise falls back to DisplayName.
        If Not String.IsNullOrEmpty(Me.ParameterAttribute.DisplayNameFilter) Then
            Me._DisplayNameFilter = Me.ParameterAttribute.DisplayNameFilter
        Else
            Me._DisplayNameFilter = Me.ParameterAttribute.DisplayName
        End If

        ' An empty DisplayName pauses an attached debugger; construction then continues with that
        ' empty value.
        If String.IsNullOrEmpty(Me.ParameterAttribute.DisplayName) Then
            Debugger.Break()
        End If
        Me._DisplayName = Me.ParameterAttribute.DisplayName
    End Sub

#Region "Properties"
    Private _Name As String
    Public ReadOnly Property Name As String
        Get
            Return Me._Name
        End Get
    End Property

    Private _BindingPath As String
    Public ReadOnly Property BindingPath As String
        Get
            Return Me._BindingPath
        End Get
    End Property

    Private _ParameterDataType As Type
    Public ReadOnly Property ParameterDataType As Type
        Get
            Return Me._ParameterDataType
        End Get
    End Property

    Private _DisplayName As String
    Public ReadOnly Property DisplayName As String
        Get
            Return Me._DisplayName
        End Get
    End Property

    Private _DisplayNameFilter As String
    Public ReadOnly Property DisplayNameFilter As String
        Get
            Return Me._DisplayNameFilter
        End Get
    End Property

    Private _ParameterAttribute As SuchParameterAttribute
    Public ReadOnly Property ParameterAttribute As SuchParameterAttribute
        Get
            Return Me._ParameterAttribute
        End Get
    End Property

    Private _isSelected As Boolean = False
    Public Property IsSelected As Boolean
        Get
            Return Me._isSelected
        End Get
        Set(value As Boolean)
            Me.SetProperty(Me._isSelected, value, "IsSelected")
        End Set
    End Property

    Private _isVisible As Boolean = True
    Public Property IsVisible As Boolean
        Get
            Return Me._isVisible
        End Get
        Set(value As Boolean)
            Me.SetProperty(Me._isVisible, value, "IsVisible")
        End Set
    End Property
#End Region

End Class

Public Class FilterSetting
    Inherits ObjectBase

    Public Sub New(ByVal dataType As Type)
        Dim parameters As New List(Of ParameterSetting)
        Me.SearchAvailableColumns(dataType, parameters)
        For Each param In parameters.OrderBy(Function(p) p.ParameterAttribute.OrderNumber)
            Me.ParametersCollection.Add(param)
        Next
    End Sub

    Private ReadOnly _interfaceVisited As New List(Of Type)
    ''' <summary>
    ''' Attributes declared on interface members are not seen through the class's own properties, so
    ''' each implemented interface is scanned too. An interface is recorded as visited after its own
    ''' recursion, which means one reached through several paths, such as two interfaces sharing a
    ''' base, is scanned once.
    ''' </summary>
    Private Sub SearchAvailableColumns(ByVal dataType As Type, ByVal parametersList As List(Of ParameterSetting))

        For Each propertyInfo In dataType.GetProperties().Where(Function(p) p.GetCustomAttributes(GetType(SuchParameterAttribute), True).Count > 0)
            parametersList.Add(New ParameterSetting(propertyInfo))
        Next

        For Each subDataType In dataType.GetInterfaces()
            If Not Me._interfaceVisited.Contains(subDataType) Then
                Me.SearchAvailableColumns(subDataType, parametersList)
                Me._interfaceVisited.Add(subDataType)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Sets every parameter's flag, selecting the listed names and deselecting all others.
    ''' </summary>
    Public Sub SetSelectedParameter(ByVal selectedParameterNames As IEnumerable(Of String))
        For Each par In Me.Parameters
            par.IsSelected = selectedParameterNames.Contains(par.Name)
        Next
    End Sub

    ''' <summary>
    ''' Only turns selection on for matching names and leaves other parameters unchanged. Names with
    ''' no matching parameter are ignored.
    ''' </summary>
    Public Sub SetSelectedParameter(ByVal selectedParameter As IEnumerable(Of UserFilterSetting))
        For Each st In selectedParameter
            Dim filterSetting = Me.Parameters.Where(Function(p) p.Name.Equals(st.Name)).Select(Function(p) p).FirstOrDefault()

            If filterSetting IsNot Nothing Then
                filterSetting.IsSelected = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' An unknown name is ignored. With duplicate names, only the first match changes.
    ''' </summary>
    Public Sub SetParameterVisibility(ByVal name As String, ByVal visibility As Boolean)
        Dim parameter = Me.Parameters.Where(Function(p) p.Name.Equals(name)).Select(Function(p) p).FirstOrDefault()
        If parameter IsNot Nothing Then parameter.IsVisible = visibility
    End Sub

    Private ReadOnly Property ParametersCollection As New ObjectModel.ObservableCollection(Of ParameterSetting)
    Public ReadOnly Property Parameters As New ObjectModel.ReadOnlyObservableCollection(Of ParameterSetting)(Me.ParametersCollection)

    Public Event RefreshFilterSettingEvent As EventHandler(Of EventArgs)
    Public Sub RefreshFilterSetting()
        RaiseEvent RefreshFilterSettingEvent(Me, EventArgs.Empty)
    End Sub

End Class
End Namespace
