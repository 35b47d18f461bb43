' Wraps one DataGrid.DataGridSetting in a dialog. OK refreshes the setting and closes with False,
' while Cancel closes with True without refreshing.
Namespace ViewModel
''' <summary>
''' DataGrid Setting
''' </summary>
Public Class GridSettingViewModel
    Inherits ViewModelBase
    Private _GridSetting As DataGrid.DataGridSetting = Nothing
    Sub New(GridSetting As DataGrid.DataGridSetting)
        _GridSetting = GridSetting
    End Sub
    Public ReadOnly Property GridSetting As DataGrid.DataGridSetting
        Get
            Return _GridSetting
        End Get
    End Property

    Public Property OKCommand As New Command(AddressOf OKDelegate)

    Private Sub OKDelegate()
        Try
            GridSetting.RefreshGridSetting()
            ' If RefreshGridSetting throws, this line is skipped, the error is shown and the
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
