' Holds the current booking period and the year choices that DocumentItemEditor offers.
Namespace Document
Public Class EditorDataProvider
   Public Sub New(aktuellesBuchungsMonat As Integer?, aktuellesBuchungsJahr As Integer?, moeglicheBuchungsJahre As IEnumerable(Of Integer))
      Me._AktuellesBuchungsJahr = aktuellesBuchungsJahr
      Me._AktuellesBuchungsMonat = aktuellesBuchungsMonat
      If Not moeglicheBuchungsJahre Is Nothing Then
         Me.MoeglicheBuchungsJahre.AddRange(moeglicheBuchungsJahre)
         ' One year past the last listed one is appended, so {7, 8} becomes {7, 8, 9}. Nothing or
         ' an empty input leaves the list empty.
         If Me.MoeglicheBuchungsJahre.Count > 0 Then
            Me.MoeglicheBuchungsJahre.Add(Me.MoeglicheBuchungsJahre.Last() + 1)
         End If
      End If
   End Sub
   Public ReadOnly Property AktuellesBuchungsMonat As Integer?
   Public ReadOnly Property AktuellesBuchungsJahr As Integer?
   Public ReadOnly Property MoeglicheBuchungsJahre As New List(Of Integer)
End Class
End Namespace
