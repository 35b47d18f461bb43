''' <summary>
''' Combo box that an ExtendedTreeView points at (ExtendedTreeView.ComboBoxTreeView): on Loaded the
''' tree selects the node of the combo box's SelectedItem.
''' </summary>
Public Class ComboBoxTreeView
    Inherits Controls.ComboBox
End Class
