Namespace POS.Touch

    ''' <summary>
    ''' A product key (DatensatzID = article ID) or a product-group key (DatensatzID = group ID of
    ''' the WarengruppenCollection) of the product area.
    ''' </summary>
    Public Class ProduktButton
        Inherits ObjectBase
        Implements IProduktButton

        Private _lngID As Long
        Private _intPositionIndex As Integer
        Private _strNummer As String
        Private _strBezeichnung As String
        Private _strTextOptional As String
        Private _decPreis As Decimal
        ''' <summary>
        ''' Defaults to True, so product keys show their price unless told otherwise;
        ''' CreateWarengruppenButton switches it off for group keys.
        ''' </summary>
        Private _booPreisAnzeigen As Boolean = True
        ''' <summary>
        ''' Set only by the constructor or by SetValues(IProduktButton), because Foto has no setter.
        ''' </summary>
        Private _objFoto As IProduktFoto
        Private _booBalkenAnzeigen As Boolean
        Private _enmType As ProduktButtonType
        Private _lngDatensatzID As Long
        ''' <summary>
        ''' Feeds BalkenText and BalkenFarbe; stays Nothing for keys made by CreateProduktButton, so
        ''' their bar has colour 0 and shows their own Nummer.
        ''' </summary>
        Private _objWarengruppe As IWarengruppenAuswahlItem
        ''' <summary>
        ''' Its setter writes the field directly, so changing it raises no change notification.
        ''' </summary>
        Private _lngFremdPreisListenID As Long?

        Public Sub New()
        End Sub

        Public Sub New(Foto As IProduktFoto)
            _objFoto = Foto
        End Sub

        ''' <summary>
        ''' WarengruppenID: the group of the article in the WarengruppenCollection.
        ''' </summary>
        Public Property WarengruppenID As Long

        ''' <summary>
        ''' Builds an article key in which DatensatzID is the article ID. PreisAnzeigen keeps its
        ''' True default and BalkenAnzeigen stays False.
        ''' </summary>
        Public Shared Function CreateProduktButton(Nummer As String, Text As String, Preis As Decimal, ID As Long, WarengruppenID As Long, Foto As IProduktFoto, FremdPreisListenID As Long?) As ProduktButton
            Return New ProduktButton(Foto) With {.Type = ProduktButtonType.Produkt, .Nummer = Nummer, .Bezeichnung = Text, .Preis = Preis,
                .DatensatzID = ID, .WarengruppenID = WarengruppenID, .FremdPreisListenID = FremdPreisListenID}
        End Function

        Public Shared Function CreateWarengruppenButton(Warengruppe As IWarengruppenAuswahlItem) As ProduktButton
            ' A group key shows no price but shows the bar. Preis stays 0, and SetValues fills in
            ' the group reference, ID, number and text.
            Dim Button As New ProduktButton With {.Type = ProduktButtonType.Warengruppe, .PreisAnzeigen = False, .BalkenAnzeigen = True}
            Button.SetValues(Warengruppe)
            Return Button
        End Function

        Public Property ID As Long Implements IProduktButton.ID
            Get
                Return _lngID
            End Get
            Set(value As Long)
                SetProperty(_lngID, value)
            End Set
        End Property

        Public Property PositionIndex As Integer Implements IProduktButton.PositionIndex
            Get
                Return _intPositionIndex
            End Get
            Set(value As Integer)
                SetProperty(_intPositionIndex, value)
            End Set
        End Property

        Public Property Nummer As String Implements IProduktButton.Nummer
            Get
                Return _strNummer
            End Get
            Set(value As String)
                SetProperty(_strNummer, value)
            End Set
        End Property

        Public Property Bezeichnung As String Implements IProduktButton.Bezeichnung
            Get
                Return _strBezeichnung
            End Get
            Set(value As String)
                ' Text is derived from Bezeichnung, so the second notification is raised only when
                ' SetProperty reports a real change.
                If SetProperty(_strBezeichnung, value) Then OnPropertyChanged(NameOf(Text))
            End Set
        End Property

        Public Property TextOptional As String Implements IProduktButton.TextOptional
            Get
                Return _strTextOptional
            End Get
            Set(value As String)
                ' TextOptional feeds both Text and TextAnzeigen, so both are notified together.
                If SetProperty(_strTextOptional, value) Then
                    OnPropertyChanged(NameOf(Text))
                    OnPropertyChanged(NameOf(TextAnzeigen))
                End If
            End Set
        End Property

        Public ReadOnly Property TextAnzeigen As Boolean Implements IProduktButton.TextAnzeigen
            Get
                ' Text is hidden only when a photo exists and no optional text is set. A key
                ' without a photo always shows its text.
                Return Foto Is Nothing OrElse Not String.IsNullOrEmpty(TextOptional)
            End Get
        End Property

        Public Property Preis As Decimal Implements IProduktButton.Preis
            Get
                Return _decPreis
            End Get
            Set(value As Decimal)
                SetProperty(_decPreis, value)
            End Set
        End Property

        Public Property PreisAnzeigen As Boolean Implements IProduktButton.PreisAnzeigen
            Get
                Return _booPreisAnzeigen
            End Get
            Set(value As Boolean)
                SetProperty(_booPreisAnzeigen, value)
            End Set
        End Property

        Public ReadOnly Property Foto As IProduktFoto Implements IProduktButton.Foto
            Get
                Return _objFoto
            End Get
        End Property

        Public ReadOnly Property Text As String Implements IProduktButton.Text
            Get
                ' A non-empty TextOptional wins. For example, Bezeichnung "Cola" with TextOptional
                ' "" gives "Cola", and with TextOptional "Cola 0,5" gives "Cola 0,5".
                Return If(String.IsNullOrEmpty(TextOptional), Bezeichnung, TextOptional)
            End Get
        End Property

        Public ReadOnly Property BalkenText As String Implements IProduktButton.BalkenText
            Get
                ' Uses the group's Nummer when a group is set and its Nummer is not Nothing;
                ' otherwise it falls back to the key's own Nummer.
                Return If(_objWarengruppe?.Nummer, Nummer)
            End Get
        End Property

        Public ReadOnly Property BalkenFarbe As Integer Implements IProduktButton.BalkenFarbe
            Get
                Return If(_objWarengruppe Is Nothing, 0, _objWarengruppe.GetFarbeRoot())
            End Get
        End Property

        ''' <summary>
        ''' The bar colour as "#RRGGBB"; the stored colour is a VB colour value (&amp;HBBGGRR).
        ''' </summary>
        Public ReadOnly Property BalkenFarbeHash As String Implements IProduktButton.BalkenFarbeHash
            Get
                Dim Farbe = BalkenFarbe
                ' Takes the low byte as red, the middle byte as green and the high byte as blue.
                ' For example, &H0080FF gives "#FF8000", and 0 gives "#000000".
                Return String.Format("#{0:X2}{1:X2}{2:X2}", Farbe And &HFF, (Farbe >> 8) And &HFF, (Farbe >> 16) And &HFF)
            End Get
        End Property

        Public Property BalkenAnzeigen As Boolean Implements IProduktButton.BalkenAnzeigen
            Get
                Return _booBalkenAnzeigen
            End Get
            Set(value As Boolean)
                SetProperty(_booBalkenAnzeigen, value)
            End Set
        End Property

        Public Property Type As ProduktButtonType Implements IProduktButton.Type
            Get
                Return _enmType
            End Get
            Set(value As ProduktButtonType)
                SetProperty(_enmType, value)
            End Set
        End Property

        Public Property DatensatzID As Long Implements IProduktButton.DatensatzID
            Get
                Return _lngDatensatzID
            End Get
            Set(value As Long)
                SetProperty(_lngDatensatzID, value)
            End Set
        End Property

        Public Property Warengruppe As IWarengruppenAuswahlItem Implements IProduktButton.Warengruppe
            Get
                Return _objWarengruppe
            End Get
            Set(value As IWarengruppenAuswahlItem)
                If SetProperty(_objWarengruppe, value) Then
                    OnPropertyChanged(NameOf(BalkenFarbe))
                    OnPropertyChanged(NameOf(BalkenFarbeHash))
                End If
            End Set
        End Property

        Public Property FremdPreisListenID As Long? Implements IProduktButton.FremdPreisListenID
            Get
                Return _lngFremdPreisListenID
            End Get
            Set(value As Long?)
                _lngFremdPreisListenID = value
            End Set
        End Property

        ''' <summary>
        ''' Lists and debug views therefore show the same text as the key face.
        ''' </summary>
        Public Overrides Function ToString() As String Implements IProduktButton.ToString
            Return Text
        End Function

        ''' <summary>
        ''' Copies the displayed state of another key. ID, PositionIndex, WarengruppenID and
        ''' BalkenAnzeigen keep their current values.
        ''' </summary>
        Public Sub SetValues(ProduktButton As IProduktButton) Implements IProduktButton.SetValues
            Type = ProduktButton.Type
            Nummer = ProduktButton.Nummer
            Bezeichnung = ProduktButton.Bezeichnung
            TextOptional = ProduktButton.TextOptional
            Preis = ProduktButton.Preis
            PreisAnzeigen = ProduktButton.PreisAnzeigen
            ' Foto is read-only, so the field is written directly and the change is announced by
            ' hand at the end.
            _objFoto = ProduktButton.Foto
            DatensatzID = ProduktButton.DatensatzID
            Warengruppe = ProduktButton.Warengruppe
            FremdPreisListenID = ProduktButton.FremdPreisListenID
            OnPropertyChanged(NameOf(Foto))
        End Sub

        ''' <summary>
        ''' Warengruppe must not be Nothing, because its ID is read right after. The group is
        ''' assigned first so the bar colour notifications fire; Type, Preis and TextOptional are
        ''' left untouched.
        ''' </summary>
        Public Sub SetValues(Warengruppe As IWarengruppenAuswahlItem) Implements IProduktButton.SetValues
            Me.Warengruppe = Warengruppe
            DatensatzID = Warengruppe.ID
            Nummer = Warengruppe.Nummer
            Bezeichnung = Warengruppe.AnzeigeText
        End Sub

    End Class

End Namespace
