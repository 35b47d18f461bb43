' Lets the user pick a receipt to repeat from a list, passing each double-click to the view model
' and changing one column header to match the selected document type. The view model is cached
' when the DataContext changes, so both handlers depend on that having happened first.
Imports System.Windows.Threading

Namespace POS.Touch
Public Class BonWiederholenView

    ''' <summary>
    ''' Stays Nothing until a DataContext is assigned, and is set back to Nothing if the DataContext
    ''' is cleared.
    ''' </summary>
    Dim _objVM As BonWiederholenViewModel = Nothing

    Private Sub BonWiederholenView_DataContextChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles MyClass.DataContextChanged
        ' DirectCast requires the DataContext to be a BonWiederholenViewModel or Nothing; any
        ' other type throws.
        _objVM = DirectCast(Me.DataContext, BonWiederholenViewModel)
    End Sub

    Private Sub ItemDoubleClick(ByVal Sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        _objVM.Auswaehlen()
    End Sub


    Protected Sub CheckedChanged()

        ' Other income and expense entries have no customer, so the column shows a description
        ' instead.
        If _objVM.Client.SelectedBelegartInfo = BelegartInfo.SonstigeEinnahmenAusgaben Then
            KundeBezeichnung.Header = "Bezeichnung"
        Else
            KundeBezeichnung.Header = "Kunde"
        End If

    End Sub


End Class
End Namespace
