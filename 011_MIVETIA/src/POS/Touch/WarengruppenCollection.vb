Namespace POS.Touch

    ''' <summary>
    ''' The product groups of the Fakt database: main groups (UntergruppenID 0) and their subgroups.
    ''' A group's DatensatzID is its place in Items, counted from 1.
    ''' </summary>
    Public Class WarengruppenCollection

        Public Enum SortierungWarengruppe
            Bezeichnung
            Nummer
        End Enum

        Public ReadOnly Property Items As New List(Of WarengruppenCollectionItem)

        ''' <summary>
        ''' Unless changed, subgroups are ordered by Nummer.
        ''' </summary>
        Public Property SortierungUG As SortierungWarengruppe = SortierungWarengruppe.Nummer

        Public Function GetWarengruppe(ID As Long) As WarengruppenCollectionItem
            ' IDs count from 1, so ID 1 gives Items(0). IDs outside 1 to Count return Nothing
            ' instead of throwing.
            If ID < 1 OrElse ID > Items.Count Then Return Nothing
            Return Items(CInt(ID) - 1)
        End Function

        Public Function GetWarengruppe(ArtikelgruppenID As Long, UntergruppenID As Long) As WarengruppenCollectionItem
            ' A main group is found with UntergruppenID 0. If several items match, the first one
            ' wins.
            Return Items.FirstOrDefault(Function(w) w.ArtikelgruppenID = ArtikelgruppenID AndAlso w.UntergruppenID = UntergruppenID)
        End Function

        Public Function GetDatensatzID(Warengruppe As WarengruppenCollectionItem) As Long
            ' IndexOf compares references, since WarengruppenCollectionItem does not override
            ' Equals. An item not in Items gives 0, which GetWarengruppe(ID) rejects.
            Return Items.IndexOf(Warengruppe) + 1
        End Function

        ''' <summary>
        ''' Fills the group tree: main groups as roots in their order, subgroups below them sorted by
        ''' SortierungUG.
        ''' </summary>
        Public Sub InitializeWarengruppenAuswahl(Auswahl As IWarengruppenAuswahl)
            ' Main groups keep their order in Items.
            For Each Gruppe In Items.Where(Function(w) w.UntergruppenID = 0).ToList()
                Dim Root = Auswahl.AddRootWarengruppe(GetDatensatzID(Gruppe), Gruppe.Nummer, Gruppe.AnzeigeText, Gruppe.Farbe, Gruppe.Bezeichnung, Gruppe.ArtikelgruppenID, 0)
                ' Subgroups are matched to their main group by ArtikelgruppenID alone. A subgroup
                ' whose main group is missing from Items is never added.
                Dim Untergruppen = Items.Where(Function(w) w.ArtikelgruppenID = Gruppe.ArtikelgruppenID AndAlso w.UntergruppenID > 0)
                ' Nummer is sorted as text, so "10" comes before "9".
                Untergruppen = If(SortierungUG = SortierungWarengruppe.Bezeichnung, Untergruppen.OrderBy(Function(w) w.Bezeichnung), Untergruppen.OrderBy(Function(w) w.Nummer))
                For Each Untergruppe In Untergruppen.ToList()
                    ' Root, returned by AddRootWarengruppe, is passed in as the parent of each
                    ' subgroup.
                    Auswahl.AddWarengruppe(GetDatensatzID(Untergruppe), Untergruppe.Nummer, Untergruppe.AnzeigeText, Untergruppe.Farbe, Untergruppe.Bezeichnung, Root, Untergruppe.ArtikelgruppenID, Untergruppe.UntergruppenID)
                Next
            Next
        End Sub

    End Class

    Public Class WarengruppenCollectionItem
        Public Property ArtikelgruppenID As Long
        Public Property UntergruppenID As Long
        Public Property Nummer As String
        Public Property Bezeichnung As String
        Public Property AnzeigeText As String
        Public Property Farbe As Integer
    End Class

End Namespace
