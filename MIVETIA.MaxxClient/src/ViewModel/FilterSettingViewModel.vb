' Wraps one Filter.FilterSetting in a dialog. OK refreshes the setting and closes with False,
' while Cancel closes with True without refreshing.
Namespace ViewModel
''' <summary>
''' FilterSetting eines FilterDockPanel
''' </summary>
Public Class FilterSettingViewModel
    Inherits ViewModelBase
    Private _FilterSetting As Filter.FilterSetting = Nothing
    Sub New(FilterSetting As Filter.FilterSetting)
        _FilterSetting = FilterSetting
    End Sub
    Public ReadOnly Property FilterSetting As Filter.FilterSetting
        Get
            Return _FilterSetting
        End Get
    End Property

    Public Property OKCommand As New Command(AddressOf OKDelegate)

    Private Sub OKDelegate()
        Try
            FilterSetting.RefreshFilterSetting()
            ' If RefreshFilterSetting throws, this line is skipped, the error is shown and the
            ' dialog stays open.
            Me.Close(False)
        Catch ex As Exception
            UIFunction.ShowException(ex)
        End Try

    End Sub

    Public Property CancelCommand As New Command(AddressOf CancelDelegate)

    Private Sub CancelDelegate()
        Try
            Me.Close(True)
        Catch ex As Exception
            UIFunction.ShowException(ex)
        End Try

    End Sub

End Class
End Namespace
