' Holds the customer search criteria (free text, name, number, postal code and place) and raises
' FilterKundeSuchenChanged when a criterion is set, so a listener can run the search again;
' property notifications go through the inherited SetProperty and OnPropertyChanged. VollText
' raises the event only when SetProperty reports a change, while Name, PLZ and Ort raise it on
' every assignment. Nummer holds it back for numbers starting with "$". ResetFilter clears several
' fields together and raises the event once.
Namespace POS.Touch
    Public Class FilterKundeSuchen
        Inherits ObjectBase
        Implements IFilterKundeSuchen

        Dim _strVollText As String = String.Empty
        Dim _strName As String = String.Empty
        ''' <summary>
        ''' Unlike the other fields this one has no initial value, so Nummer is Nothing until it is
        ''' first set; the null-conditional checks in its setter allow for that.
        ''' </summary>
        Dim _strNummer As String
        Dim _strPLZ As String = String.Empty
        Dim _strOrt As String = String.Empty

        Public Property VollText As String Implements IFilterKundeSuchen.VollText
            Get
                Return _strVollText
            End Get
            Set(ByVal value As String)
                If SetProperty(_strVollText, value, NameOf(VollText)) Then
                    OnFilterChanged()
                End If
            End Set
        End Property

        Public Property Name As String Implements IFilterKundeSuchen.Name
            Get
                Return _strName
            End Get
            Set(value As String)
                SetProperty(_strName, value, NameOf(Name))
                OnFilterChanged()
            End Set
        End Property

        Public Property Nummer As String Implements IFilterKundeSuchen.Nummer
            Get
                Return _strNummer
            End Get
            Set(ByVal value As String)
                ' The check uses the new value: while the new number starts with
                ' "$", this change does not start a search, nor does clearing such a number after
                ' its search. Nothing counts as not starting with it.
                Dim SearchNow As Boolean = True

                If value?.StartsWith("$") OrElse (String.IsNullOrEmpty(value) AndAlso _strNummer?.StartsWith("$")) Then
                    SearchNow = False
                End If

                ' The check above runs before this assignment because it needs the previous number
                ' still in _strNummer.
                SetProperty(_strNummer, value, NameOf(Nummer))

                If SearchNow Then
                    OnFilterChanged()
                End If
            End Set
        End Property

        Public Property PLZ As String Implements IFilterKundeSuchen.PLZ
            Get
                Return _strPLZ
            End Get
            Set(value As String)
                SetProperty(_strPLZ, value, NameOf(PLZ))
                OnFilterChanged()
            End Set
        End Property

        Public Property Ort As String Implements IFilterKundeSuchen.Ort
            Get
                Return _strOrt
            End Get
            Set(value As String)
                SetProperty(_strOrt, value, NameOf(Ort))
                OnFilterChanged()
            End Set
        End Property

        Public Event FilterKundeSuchenChanged As EventHandler(Of EventArgs)

        Private Sub OnFilterChanged()
            RaiseEvent FilterKundeSuchenChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Writes the backing fields directly instead of using the setters, so the four property
        ''' notifications are followed by one FilterKundeSuchenChanged rather than four. VollText is
        ''' left as it is.
        ''' </summary>
        Public Sub ResetFilter()
            _strName = String.Empty
            _strNummer = String.Empty
            _strPLZ = String.Empty
            _strOrt = String.Empty
            OnPropertyChanged(NameOf(Name))
            OnPropertyChanged(NameOf(Nummer))
            OnPropertyChanged(NameOf(PLZ))
            OnPropertyChanged(NameOf(Ort))
            OnFilterChanged()
        End Sub

    End Class
End Namespace
