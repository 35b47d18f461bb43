Imports MIVETIA.MaxxClient.DataContracts
Namespace ViewModel.Document
    ''' <summary>
    ''' Holds one KontaktPropertiesInfo for the Kontakt-Info dialog. It may contain only id and
    ''' title when the full lookup failed.
    ''' </summary>
    Public Class KontaktInfoViewModel
        Inherits ViewModelBase


        Public Sub New(ByVal KontaktInfo As KontaktPropertiesInfo)

            _KontaktInfo = KontaktInfo

        End Sub

        Private _KontaktInfo As KontaktPropertiesInfo
        Public ReadOnly Property KontaktInfo As KontaktPropertiesInfo
            Get
                Return _KontaktInfo
            End Get
        End Property

        ''' <summary>
        ''' The contact info starts with no live Boxx job, so its job bar and job buttons stay hidden.
        ''' Settable, as the view binds them (IsJobOpen and Ansprechpartner two-way).
        ''' </summary>
        Public Property LiveBoxx As Boolean = False
        Public Property IsJobOpen As Boolean = False
        Public Property Ansprechpartner As Object

        Public Property CloseCommand As New Command(Sub()
                                                        Close(False)
                                                    End Sub)

    End Class

End Namespace
