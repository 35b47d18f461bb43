' Carries one customer found by a search: address, notes, delivery block and the walk-in
' (Laufkundschaft) settings. The getters for Name, Anzeigename and LaufkundschaftZeilenValue build
' display text from the stored fields. A walk-in customer shows the fixed name "Laufkundschaft"
' and no address, and its info lines are joined into one text. Name, Notizen and
' LaufkundschaftInfoArt notify through the inherited SetProperty; the other setters only assign
' their field.
Imports System.Text

Namespace POS.Touch
    Public Class KundeSuchergebnis
        Inherits ObjectBase

        Implements IKundeSuchergebnis

        Dim _strName As String = String.Empty
        Dim _Nummer As Long
        ''' <summary>
        ''' Place, postal code, street and notes start as Nothing, while the name starts empty.
        ''' </summary>
        Dim _Ort As String
        Dim _PLZ As String
        Dim _Strasse As String
        Dim _strNotizen As String = Nothing
        Dim _Liefersperre As Boolean
        Dim _Laufkundschaft As Boolean
        Dim _LaufkundschaftAnzahlLeerzeilen As Integer
        Dim _objLaufKundschaftInfoArt As LaufkundschafInfoArt = LaufkundschafInfoArt.None
        Dim _LaufkundschaftTextListe As List(Of ILaufkundschaftInfoZeile)

        Public Property Name As String Implements IKundeSuchergebnis.Name
            Get
                ' The stored name stays in _strName and is only hidden while the flag is set, so
                ' clearing Laufkundschaft shows it again.
                If Laufkundschaft Then
                    Return "Laufkundschaft"
                Else
                    Return _strName
                End If
            End Get
            Set(value As String)
                SetProperty(_strName, value, NameOf(Name))
            End Set
        End Property

        Public Property Nummer As Long Implements IKundeSuchergebnis.Nummer
            Get
                Return _Nummer
            End Get
            Set(value As Long)
                _Nummer = value
            End Set
        End Property

        Public Property Ort As String Implements IKundeSuchergebnis.Ort
            Get
                Return _Ort
            End Get
            Set(value As String)
                _Ort = value
            End Set
        End Property

        Public Property PLZ As String Implements IKundeSuchergebnis.PLZ
            Get
                Return _PLZ
            End Get
            Set(value As String)
                _PLZ = value
            End Set
        End Property

        Public Property Strasse As String Implements IKundeSuchergebnis.Strasse
            Get
                Return _Strasse
            End Get
            Set(value As String)
                _Strasse = value
            End Set
        End Property

        Public ReadOnly Property Anzeigename As String Implements IKundeSuchergebnis.Anzeigename
            Get
                ' Starts with Name, so "Laufkundschaft" for a walk-in, and a capacity of 100
                ' characters, which the builder grows past if needed. For a regular customer with
                ' name "A", street "B 1", postal code "1234" and place "C" the result is "A, B 1,
                ' 1234 C"; without a street it is "A, 1234 C".
                Dim stbAnzeigename As StringBuilder = New StringBuilder(Name, 100)

                If Not Laufkundschaft Then
                    If Not String.IsNullOrEmpty(Strasse) Then
                        stbAnzeigename.Append(String.Format(", {0}", Strasse))
                    End If

                    ' Unlike the street, this part has no emptiness check: with no postal code and
                    ' no place the name is followed by a comma and two spaces.
                    stbAnzeigename.Append(String.Format(", {0} {1}", PLZ, Ort))
                End If

                Return stbAnzeigename.ToString
            End Get
        End Property

        Public Property Notizen As String Implements IKundeSuchergebnis.Notizen
            Get
                Return _strNotizen
            End Get
            Set(ByVal value As String)
                SetProperty(_strNotizen, value, NameOf(Notizen))
            End Set
        End Property

        Public Property Liefersperre As Boolean Implements IKundeSuchergebnis.Liefersperre
            Get
                Return _Liefersperre
            End Get
            Set(value As Boolean)
                _Liefersperre = value
            End Set
        End Property

        Public Property Laufkundschaft As Boolean Implements IKundeSuchergebnis.Laufkundschaft
            Get
                Return _Laufkundschaft
            End Get
            Set(value As Boolean)
                _Laufkundschaft = value
            End Set
        End Property

        Public Property LaufkundschaftAnzahlLeerzeilen As Integer Implements IKundeSuchergebnis.LaufkundschaftAnzahlLeerzeilen
            Get
                Return _LaufkundschaftAnzahlLeerzeilen
            End Get
            Set(value As Integer)
                _LaufkundschaftAnzahlLeerzeilen = value
            End Set
        End Property

        Public Property LaufkundschaftInfoArt As LaufkundschafInfoArt Implements IKundeSuchergebnis.LaufkundschaftInfoArt
            Get
                Return _objLaufKundschaftInfoArt
            End Get
            Set(value As LaufkundschafInfoArt)
                SetProperty(_objLaufKundschaftInfoArt, value, NameOf(LaufkundschaftInfoArt))
            End Set
        End Property

        ''' <summary>
        ''' The list is held by reference, so later changes to it by the caller show up in
        ''' LaufkundschaftZeilenValue; it starts as Nothing.
        ''' </summary>
        Public Property LaufkundschaftZeilen As List(Of ILaufkundschaftInfoZeile) Implements IKundeSuchergebnis.LaufkundschaftZeilen
            Get
                Return _LaufkundschaftTextListe
            End Get
            Set(value As List(Of ILaufkundschaftInfoZeile))
                _LaufkundschaftTextListe = value
            End Set
        End Property

        Public ReadOnly Property LaufkundschaftZeilenValue As String Implements IKundeSuchergebnis.LaufkundschaftZeilenValue
            Get
                If LaufkundschaftZeilen Is Nothing Then
                    Return String.Empty
                End If

                ' Each line's Text is followed by a line break. The final Trim removes the last
                ' break along with any leading whitespace of the first line and trailing
                ' whitespace of the last. Lines "X" and "Y" give "X", a line break, then "Y"; an
                ' empty list gives an empty string, as Nothing does above.
                Dim stbLKTexte As New StringBuilder(200)
                For Each Zeile As ILaufkundschaftInfoZeile In LaufkundschaftZeilen
                    stbLKTexte.AppendLine(Zeile.Text)
                Next

                Return stbLKTexte.ToString.Trim

            End Get

        End Property


    End Class
End Namespace
