' Edits a MaxxBoxx's setting together with a query definition filled from that setting, and hands
' both to ApplySetting only when the user saves. The constructor fills both objects and then
' starts change tracking on them, which the Closing handler uses to detect unsaved edits. Save
' validates both and refuses to continue when the configured finished state is one of the selected
' state filters. Cancel closes with the cancel flag set, which sends the close through the
' confirmation step in the Closing handler.
Imports MIVETIA.MaxxClient.Boxx
Imports MIVETIA.MaxxClient.Document.Query

Namespace ViewModel
    Public Class MaxxBoxxSettingViewModel
        Inherits ViewModelBase

#Region "Public Properties"
        Public Property SaveCommand As Command

        Public Property CancelCommand As Command
#End Region

#Region "Constructor"
        Public Sub New(maxxBoxx As MaxxBoxx)
            SaveCommand = New Command(AddressOf Save)
            CancelCommand = New Command(AddressOf Cancel)

            _MaxxBoxx = maxxBoxx
            _MessageService = maxxBoxx.DocumenListViewModel.MessageService
            ' This object, not maxxBoxx.Setting, is the one edited in the dialog and passed to
            ' ApplySetting on save.
            _MaxxBoxxSetting = maxxBoxx.Setting.Clone(maxxBoxx.DocumentQuery)

            _QueryParameter = maxxBoxx.DocumenListViewModel.DocumentLibrary.CreateQuery()
            ' The query is filled from the MaxxBoxx's own setting, not from the object built on
            ' the line above.
            _QueryParameter.SetMaxxBoxxParameterValues(maxxBoxx.Setting)

            ' Tracking starts only after both objects are filled; the Closing handler reads
            ' HasChanges on both.
            MaxxBoxxSetting.ChangeTracking.BeginTracking()
            QueryParameter.ChangeTracking.BeginTracking()
        End Sub
#End Region

#Region "Properties"
        Private _QueryParameter As DocumentQueryDefinition
        Public ReadOnly Property QueryParameter As DocumentQueryDefinition
            Get
                Return _QueryParameter
            End Get
        End Property

        Private _MaxxBoxxSetting As MaxxBoxxSetting
        Public ReadOnly Property MaxxBoxxSetting As MaxxBoxxSetting
            Get
                Return _MaxxBoxxSetting
            End Get
        End Property

        Private ReadOnly Property MessageService As IMessageService

        Private _MaxxBoxx As MaxxBoxx
        Private ReadOnly Property MaxxBoxx As MaxxBoxx
            Get
                Return _MaxxBoxx
            End Get
        End Property

        ''' <summary>
        ''' The list comes straight from the document library each time it is read.
        ''' </summary>
        Public ReadOnly Property StateChoiceItems As Collections.ObjectModel.ReadOnlyCollection(Of String)
            Get
                Return MaxxBoxx.DocumenListViewModel.DocumentLibrary.StateChoiceItems
            End Get
        End Property
#End Region

#Region "Methods"
        Private Sub Save()
            Try
                MaxxBoxxSetting.ValidateObject()
                QueryParameter.ValidateObject()

                ' The check runs only when a finished state is configured. Example: if
                ' StateFinished is "X" and a selected State entry has Item.Value "X", an error is
                ' shown and nothing is applied.
                If Not String.IsNullOrEmpty(Me.MaxxBoxxSetting.StateFinished) Then
                    If (From s As MehrfachZuordnung.IMehrfachZuordnung(Of StateChoiceItem) In QueryParameter.State
                        Where s.Selektiert And s.Item.Value.Equals(MaxxBoxxSetting.StateFinished)).Count > 0 Then

                        MessageService.ShowErrorMessageBox("Speichern nicht möglich, da der 'Erledigt'-Status beim Status nicht ausgewählt sein darf.")
                        Return
                    End If
                End If

                ' Close(False) is used so the Closing handler does not ask for confirmation after
                ' a save.
                MaxxBoxx.ApplySetting(MaxxBoxxSetting, QueryParameter)
                Me.Close(False)
            Catch ex As Exception
                ' Errors from validation or ApplySetting are shown, and the dialog stays open.
                MessageService.ShowException(ex)
            End Try
        End Sub

        Private Sub Cancel()
            Try
                Me.Close(True)
            Catch ex As Exception
                MessageService.ShowException(ex)
            End Try
        End Sub
#End Region

#Region "Event Handler"
        ''' <summary>
        ''' A cancel with unsaved changes is blocked first. If the user confirms, the dialog is
        ''' closed again with the cancel flag off, so this handler lets that second close through
        ''' without asking.
        ''' </summary>
        Private Sub MaxxBoxxSettingViewModel_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
            If Me.CancelButton Then
                If MaxxBoxxSetting?.HasChanges OrElse QueryParameter?.HasChanges Then
                    ' Cancel is set before asking the user, so answering no keeps the dialog open.
                    e.Cancel = True
                    If MessageService.ShowYesNoMessageBox("Wollen Sie wirklich ohne Speichern beenden?") Then
                        Me.Close(False)
                    End If
                End If
            End If
        End Sub
#End Region

    End Class
End Namespace
