Namespace Boxx
    ''' <summary>
    ''' What the MaxxBoxx (the user's document inbox) shows and does: the assignees and states it filters on, whether
    ''' only current or also forwarded documents count, which state marks a document finished and whether new
    ''' documents are notified. Kept as a JSON string in the user settings (IUserSettingsDocumentList).
    ''' </summary>
    <DataContract>
    Public Class MaxxBoxxSetting
        Inherits ObjectBase

        <DataMember>
        Public Property ParameterValuesAssignedTo As List(Of Guid)
            Get
                Return _parameterValuesAssignedTo
            End Get
            Set(value As List(Of Guid))
                SetProperty(_parameterValuesAssignedTo, value)
            End Set
        End Property
        Private _parameterValuesAssignedTo As New List(Of Guid)

        <DataMember>
        Public Property ParameterValuesState As List(Of String)
            Get
                Return _parameterValuesState
            End Get
            Set(value As List(Of String))
                SetProperty(_parameterValuesState, value)
            End Set
        End Property
        Private _parameterValuesState As New List(Of String)

        <DataMember>
        Public Property ParameterValueCurrentDocumentsOnly As Boolean
            Get
                Return _parameterValueCurrentDocumentsOnly
            End Get
            Set(value As Boolean)
                SetProperty(_parameterValueCurrentDocumentsOnly, value)
            End Set
        End Property
        Private _parameterValueCurrentDocumentsOnly As Boolean

        <DataMember>
        Public Property ParameterValueForwardedDocuments As Boolean
            Get
                Return _parameterValueForwardedDocuments
            End Get
            Set(value As Boolean)
                SetProperty(_parameterValueForwardedDocuments, value)
            End Set
        End Property
        Private _parameterValueForwardedDocuments As Boolean

        <DataMember>
        Public Property StateFinished As String
            Get
                Return _stateFinished
            End Get
            Set(value As String)
                SetProperty(_stateFinished, value)
            End Set
        End Property
        Private _stateFinished As String

        <DataMember>
        Public Property NotificationIsEnabled As Boolean
            Get
                Return _notificationIsEnabled
            End Get
            Set(value As Boolean)
                SetProperty(_notificationIsEnabled, value)
            End Set
        End Property
        Private _notificationIsEnabled As Boolean

        Public Shared Function FromJsonString(value As String) As MaxxBoxxSetting
            Return JsonConvert.DeserializeObject(Of MaxxBoxxSetting)(value)
        End Function

        Public Function ToJsonString() As String
            Return JsonConvert.SerializeObject(Me)
        End Function

        ''' <summary>
        ''' An independent copy for editing, whose parameter values are the selections of the query (the reverse of
        ''' DocumentQueryDefinition.SetMaxxBoxxParameterValues).
        ''' </summary>
        Public Function Clone(query As DocumentQueryDefinition) As MaxxBoxxSetting
            Dim result = FromJsonString(ToJsonString())
            result.ParameterValuesAssignedTo = query.AssignedTo.Where(Function(a) a.Selektiert).Select(Function(a) a.Item.ObjectId).ToList()
            result.ParameterValuesState = query.State.Where(Function(s) s.Selektiert).Select(Function(s) s.Item.Value).ToList()
            result.ParameterValueCurrentDocumentsOnly = query.CurrentDocumentsOnly
            result.ParameterValueForwardedDocuments = query.ForwardedDocuments
            Return result
        End Function

    End Class
End Namespace
