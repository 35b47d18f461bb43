' Builds a tree of groups (main groups with an ArtikelgruppenID, subgroups that also carry an
' UntergruppenID) and tracks which ones are checked in an admin selection. WarengruppenAuswahl
' holds the root list, and the item constructor attaches each child to its parent. A synthetic
' "Alle" node wraps the same root instances. Its InitializeAdminMode call wires every item's
' CheckedChanged and AuswahlTextChanged events to its parent, so changes bubble upward. Checking
' an item cascades down to its descendants, and the "Alle" node recomputes its own state from
' them.
Imports System.Collections.ObjectModel

Namespace POS.Touch

	Public Class WarengruppenAuswahl
		Implements IWarengruppenAuswahl

		Private _objRootItems As ObjectModel.ObservableCollection(Of IWarengruppenAuswahlItem) = New ObjectModel.ObservableCollection(Of IWarengruppenAuswahlItem)
		Private _objRootItemsReadOnly As ReadOnlyObservableCollection(Of IWarengruppenAuswahlItem) = New ReadOnlyObservableCollection(Of IWarengruppenAuswahlItem)(_objRootItems)


		''' <summary>
		''' Searches the whole tree depth-first in pre-order and returns the first item with that
		''' ID, or Nothing when none matches.
		''' </summary>
		Public Function GetItem(ID As Long) As IWarengruppenAuswahlItem Implements IWarengruppenAuswahl.GetItem
			Return GetAllItems(RootItems).Where(Function(i) i.ID = ID).FirstOrDefault
		End Function

		Public ReadOnly Property RootItems As ReadOnlyObservableCollection(Of IWarengruppenAuswahlItem) Implements IWarengruppenAuswahl.RootItems
			Get
				Return _objRootItemsReadOnly
			End Get
		End Property

		Public Function AddRootWarengruppe(ID As Long, Nummer As String, Text As String, Farbe As Integer, DefaultText As String, ArtikelgruppenID As Long, UntergruppenID As Long) As IWarengruppenAuswahlItem Implements IWarengruppenAuswahl.AddRootWarengruppe
			Dim Warengruppe As WarengruppenAuswahlItem = New WarengruppenAuswahlItem(ID, Nummer, Text, Farbe, DefaultText, ArtikelgruppenID, UntergruppenID)
			Me._objRootItems.Add(Warengruppe)
			Return Warengruppe
		End Function

		''' <summary>
		''' The item constructor adds the new item to Parent's children, so Parent must be a
		''' WarengruppenAuswahlItem; the item is not added to RootItems.
		''' </summary>
		Public Function AddWarengruppe(ID As Long, Nummer As String, Text As String, Farbe As Integer, DefaultText As String, Parent As IWarengruppenAuswahlItem, ArtikelgruppenID As Long, UntergruppenID As Long) As IWarengruppenAuswahlItem Implements IWarengruppenAuswahl.AddWarengruppe
			Return New WarengruppenAuswahlItem(ID, Nummer, Text, Farbe, DefaultText, Parent, ArtikelgruppenID, UntergruppenID)
		End Function

		Public Function GetWarengruppenUebersichtButtons() As IEnumerable(Of IProduktButton) Implements IWarengruppenAuswahl.GetWarengruppenUebersichtButtons
			' Only root items become buttons, and the Select is lazy: each enumeration creates new
			' buttons from the current root list.
			Return Me.RootItems.Select(Function(w) w.ToProduktButton)
		End Function

		''' <summary>
		''' Yields each item before its descendants (pre-order); a Nothing collection yields
		''' nothing.
		''' </summary>
		Private Shared Iterator Function GetAllItems(Items As IEnumerable(Of IWarengruppenAuswahlItem)) As IEnumerable(Of IWarengruppenAuswahlItem)
			If Not Items Is Nothing Then
				For Each i As IWarengruppenAuswahlItem In Items
					Yield i
					For Each iSub As IWarengruppenAuswahlItem In GetAllItems(i.Children)
						Yield iSub
					Next
				Next
			End If
		End Function

	End Class

	Public Class WarengruppenAuswahlItem
		Inherits ObjectBase
		Implements IWarengruppenAuswahlItem

		''' <summary>
		''' Set only at the end of InitializeAdminMode, so CheckMeChecked skips the "all descendants
		''' checked" recalculation while the tree is still being wired.
		''' </summary>
		Private _booAdminModeInitialized As Boolean = False
		''' <summary>
		''' True while the Checked setter cascades to children, so this node does not recompute its
		''' own state from half-updated children.
		''' </summary>
		Private _booOnChecked As Boolean = False

		Private _objChildren As ObjectModel.ObservableCollection(Of IWarengruppenAuswahlItem) = New ObjectModel.ObservableCollection(Of IWarengruppenAuswahlItem)
		Private _objParent As IWarengruppenAuswahlItem = Nothing
		Private _objChildrenReadOnly As ReadOnlyObservableCollection(Of IWarengruppenAuswahlItem) = New ReadOnlyObservableCollection(Of IWarengruppenAuswahlItem)(_objChildren)
		Private _lngID As Long = 0
		Private _strText As String = Nothing
		Private _strDefaultText As String = Nothing
		Private _strNummer As String = Nothing
		Private _intFarbe As Integer = Nothing
		Private _booChecked As Boolean = False

		Private _lngArtikelgruppenID As Long = Nothing
		Private _lngUntergruppenID As Long = Nothing

		''' <summary>
		''' Creates the "Alle" node with ID, ArtikelgruppenID and UntergruppenID all 0. Its children
		''' are the root instances themselves, whose Parent stays Nothing.
		''' </summary>
		Friend Sub New(Warengruppen As IWarengruppenAuswahl, OptionsButtonZuordnungen As Generic.List(Of IOptionButtonsZuordnungDataItem), NeuDefinition As Boolean)
			MyBase.New()
			Me._strText = "Alle"
			For Each warengruppe As IWarengruppenAuswahlItem In Warengruppen.RootItems
				_objChildren.Add(warengruppe)
			Next
			InitializeAdminMode(OptionsButtonZuordnungen, NeuDefinition)
		End Sub

		Friend Sub New(ID As Long, Nummer As String, Text As String, Farbe As Integer, DefaultText As String, ArtikelgruppenID As Long, UntergruppenID As Long)
			MyBase.New()

			Me._lngID = ID
			Me._intFarbe = Farbe
			Me._strNummer = Nummer
			Me._strText = Text
			Me._strDefaultText = DefaultText
			Me._lngArtikelgruppenID = ArtikelgruppenID
			Me._lngUntergruppenID = UntergruppenID

		End Sub

		Friend Sub New(ID As Long, Nummer As String, Text As String, Farbe As Integer, DefaultText As String, Parent As IWarengruppenAuswahlItem, ArtikelgruppenID As Long, UntergruppenID As Long)
			Me.New(ID, Nummer, Text, Farbe, DefaultText, ArtikelgruppenID, UntergruppenID)
			Me._objParent = Parent
			' Registers this item with its parent, which is what makes it reachable through
			' Children, GetItem and the text and check logic.
			CType(Parent, WarengruppenAuswahlItem)._objChildren.Add(Me)
		End Sub

		Public ReadOnly Property Parent As IWarengruppenAuswahlItem Implements IWarengruppenAuswahlItem.Parent
			Get
				Return _objParent
			End Get
		End Property

		Public ReadOnly Property Children As ReadOnlyObservableCollection(Of IWarengruppenAuswahlItem) Implements IWarengruppenAuswahlItem.Children
			Get
				Return _objChildrenReadOnly
			End Get
		End Property
		Public ReadOnly Property ID As Long Implements IWarengruppenAuswahlItem.ID
			Get
				Return _lngID
			End Get
		End Property

		Public Property Text As String Implements IWarengruppenAuswahlItem.Text
			Get
				Return _strText
			End Get
			Set(value As String)
				_strText = value
				OnPropertyChanged("Text")
				OnPropertyChanged("AnzeigeText")
			End Set
		End Property

		Public ReadOnly Property AnzeigeText As String Implements IWarengruppenAuswahlItem.AnzeigeText
			Get
				If Not String.IsNullOrEmpty(Me.Text) Then
					Return Me.Text
				Else
					Return Me.DefaultText
				End If
			End Get
		End Property

		Public ReadOnly Property DefaultText As String Implements IWarengruppenAuswahlItem.DefaultText
			Get
				Return _strDefaultText
			End Get
		End Property

		Public ReadOnly Property Nummer As String Implements IWarengruppenAuswahlItem.Nummer
			Get
				Return _strNummer
			End Get
		End Property

		Public Property Farbe As Integer Implements IWarengruppenAuswahlItem.Farbe
			Get
				Return _intFarbe
			End Get
			Set(value As Integer)
				_intFarbe = value
				OnPropertyChanged("Farbe")
			End Set
		End Property

		Public Property Checked As Boolean Implements IWarengruppenAuswahlItem.Checked
			Get
				Return _booChecked
			End Get
			Set(value As Boolean)
				' Children are set first. Each child's CheckedChanged calls this node's
				' CheckMeChecked(Nothing), which skips recalculation while this flag is True.
				Me._booOnChecked = True
				For Each i As IWarengruppenAuswahlItem In Me.Children
					CType(i, WarengruppenAuswahlItem).Checked = value
				Next
				' CheckedChanged is raised only when SetProperty reports a change, but
				' AuswahlTextChanged is raised on every assignment.
				If SetProperty(_booChecked, value, "Checked") Then
					RaiseEvent CheckedChanged(Me, New EventArgs)
				End If
				RaiseEvent AuswahlTextChanged(Me, New EventArgs)
				_booOnChecked = False
			End Set
		End Property

		Public ReadOnly Property ArtikelgruppenID As Long Implements IWarengruppenAuswahlItem.ArtikelgruppenID
			Get
				Return _lngArtikelgruppenID
			End Get
		End Property

		Public ReadOnly Property UntergruppenID As Long Implements IWarengruppenAuswahlItem.UntergruppenID
			Get
				Return _lngUntergruppenID
			End Get
		End Property

		''' <summary>
		''' True for a main group (no subgroup).
		''' </summary>
		Public ReadOnly Property Gruppe As Boolean Implements IWarengruppenAuswahlItem.Gruppe
			Get
				Return ArtikelgruppenID <> 0 AndAlso UntergruppenID = 0
			End Get
		End Property

		Public ReadOnly Property AuswahlText As String Implements IWarengruppenAuswahlItem.AuswahlText
			Get
				Return GetAuswahlText()
			End Get
		End Property

		Private Function GetAuswahlText() As String
			Dim strBuilder As System.Text.StringBuilder = New System.Text.StringBuilder(50)
			' Applies only to the "Alle" node: "alle" when it is checked, otherwise the non-blank
			' texts of its children joined with ", " in string order of Nummer.
			If Me.ArtikelgruppenID = 0 And Me.UntergruppenID = 0 Then
				If Me.Checked Then
					strBuilder.Append("alle")
					Return strBuilder.ToString
				Else
					For Each i As IWarengruppenAuswahlItem In Me.Children.OrderBy(Function(c) c.Nummer)
						If Not String.IsNullOrWhiteSpace(i.AuswahlText) Then
							If strBuilder.ToString <> String.Empty Then
								strBuilder.Append(", ")
							End If
							strBuilder.Append(i.AuswahlText)
						End If
					Next
				End If
			End If
			' A subgroup contributes only its own Nummer when checked, and its children are
			' ignored.
			If Not Me.UntergruppenID = 0 Then
				If Me.Checked = True Then
					strBuilder.Append(Me.Nummer)
				End If
				Return strBuilder.ToString
			End If
			' Not binds tighter than And here, so this means a main group. Example: a checked
			' group "10" with checked subgroup "3" gives "10, 10-3"; if only the subgroup is
			' checked, it gives "10-3".
			If Not Me.ArtikelgruppenID = 0 And Me.UntergruppenID = 0 Then
				If Me.Checked = True Then
					strBuilder.Append(Me.Nummer)
				End If
				For Each i As IWarengruppenAuswahlItem In Me.Children.OrderBy(Function(c) c.Nummer)
					If Not String.IsNullOrWhiteSpace(i.AuswahlText) Then
						If strBuilder.ToString <> String.Empty Then
							strBuilder.Append(", ")
						End If
						strBuilder.Append(String.Format("{0}-{1}", Me.Nummer, i.AuswahlText))
					End If
				Next
			End If
			Return strBuilder.ToString
		End Function

		Private Sub InitializeAdminMode(OptionsButtonZuordnungen As Generic.List(Of IOptionButtonsZuordnungDataItem), NeuDefinition As Boolean)
			Me._booChecked = False
			For Each Warengruppe As IWarengruppenAuswahlItem In Me.Children
				' Any change in a child makes this node rerun CheckMeChecked and raise its own
				' CheckedChanged, so the notification climbs to the top.
				AddHandler Warengruppe.CheckedChanged, Sub() CheckMeChecked(Nothing)
				AddHandler Warengruppe.AuswahlTextChanged, Sub() RaiseEvent AuswahlTextChanged(Me, New EventArgs)

				' Children are initialized before this node reads the saved assignments, so the
				' state is loaded bottom-up.
				CType(Warengruppe, WarengruppenAuswahlItem).InitializeAdminMode(OptionsButtonZuordnungen, NeuDefinition)
			Next
			' A new definition starts with everything unchecked, and the saved assignments are not
			' read.
			If NeuDefinition = False Then
				CheckMeChecked(OptionsButtonZuordnungen)
			End If
			Me._booAdminModeInitialized = True
		End Sub

		Public Overrides Function ToString() As String
			Return Text
		End Function


		''' <summary>
		''' Walks up the Parent chain and returns the Farbe of the top item. Root items have no
		''' Parent, so they return their own Farbe and never reach the "Alle" node.
		''' </summary>
		Public Function GetFarbeRoot() As Integer Implements IWarengruppenAuswahlItem.GetFarbeRoot
			If Me.Parent IsNot Nothing Then
				Return Me.Parent.GetFarbeRoot
			Else
				Return Me.Farbe
			End If
		End Function

		Public Function ToProduktButton() As IProduktButton Implements IWarengruppenAuswahlItem.ToProduktButton
			Return ProduktButton.CreateWarengruppenButton(Me)
		End Function


		''' <summary>
		''' With a list, this node's state is loaded from saved assignments. With Nothing, it is a
		''' reaction to a child's change. In both cases PropertyChanged and CheckedChanged are
		''' raised at the end.
		''' </summary>
		Private Sub CheckMeChecked(OptionsButtonZuordnungen As Generic.List(Of IOptionButtonsZuordnungDataItem))
			If OptionsButtonZuordnungen IsNot Nothing Then
				' With no saved assignments, the ID-0 node is checked through the setter, so the
				' check cascades to every item.
				If OptionsButtonZuordnungen.Count = 0 AndAlso ID = 0 Then
					Me.Checked = True
				ElseIf Not Me.ArtikelgruppenID = 0 And Me.UntergruppenID = 0 Then
					' These branches write the field directly, so nothing cascades to children. A
					' main group is checked if any assignment names its ArtikelgruppenID with
					' UntergruppenID 0.
					_booChecked = OptionsButtonZuordnungen.Where(Function(z) z.ArtikelgruppenID = Me.ArtikelgruppenID AndAlso z.UntergruppenID = 0).Count <> 0

				ElseIf Not Me.UntergruppenID = 0 Then
					_booChecked = OptionsButtonZuordnungen.Where(Function(z) z.UntergruppenID = Me.UntergruppenID AndAlso z.ArtikelgruppenID = Me.ArtikelgruppenID).Count <> 0
				End If
			ElseIf Me._booAdminModeInitialized AndAlso Me._booOnChecked = False AndAlso (Me.ArtikelgruppenID = 0 And Me.UntergruppenID = 0) Then
				Dim allWarengruppen As IEnumerable(Of IWarengruppenAuswahlItem) = GetAllItems(Children)
				_booChecked = allWarengruppen.Count.Equals(allWarengruppen.Where(Function(i) i.Checked).Count)
			End If
			OnPropertyChanged("Checked")
			RaiseEvent CheckedChanged(Me, New EventArgs)
		End Sub


		Public Event CheckedChanged As EventHandler(Of EventArgs) Implements IWarengruppenAuswahlItem.CheckedChanged
		Public Event AuswahlTextChanged As EventHandler(Of EventArgs) Implements IWarengruppenAuswahlItem.AuswahlTextChanged

		''' <summary>
		''' Same pre-order walk as WarengruppenAuswahl.GetAllItems: each item is yielded before its
		''' descendants, and Nothing yields nothing.
		''' </summary>
		Private Shared Iterator Function GetAllItems(Items As IEnumerable(Of IWarengruppenAuswahlItem)) As IEnumerable(Of IWarengruppenAuswahlItem)
			If Not Items Is Nothing Then
				For Each i As IWarengruppenAuswahlItem In Items
					Yield i
					For Each iSub As IWarengruppenAuswahlItem In GetAllItems(i.Children)
						Yield iSub
					Next
				Next
			End If
		End Function

	End Class


End Namespace
