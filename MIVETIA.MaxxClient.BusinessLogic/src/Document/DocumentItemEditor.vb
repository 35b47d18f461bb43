' Wraps one DocumentItem for editing and works out which accounting fields (RWErledigt,
' Belegkreis, booking month and year) the UI may use. The constructor fills the year choices from
' an EditorDataProvider and the month choices with 1 to 12, then listens to the document's
' PropertyChanged. Changes to the document's fields go through one handler. It fills defaults from
' the provider or clears dependent fields, then re-raises the computed IsEnabled flags, since
' those have no setters of their own. The provider must hold the current values the handler needs,
' or the handler throws.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports MIVETIA.MaxxClient.Document

Namespace Document
Public Class DocumentItemEditor
   Inherits BindingObjectBase

#Region "DataProvider"
   Private ReadOnly Property DataProvider As EditorDataProvider = Nothing
#End Region


#Region "Constructor"
   Friend Sub New(document As DocumentItem, dataProvider As EditorDataProvider)
      Me._Document = document

      Me._DataProvider = dataProvider

#Region "BuchungsMonateCollection"
      For Each buchungsJahr In Me.DataProvider.MoeglicheBuchungsJahre
         ' Ausbaubar (Datenbankgrundlage möglich)
         Me.BuchungsJahreCollection.Add(buchungsJahr)
      Next

      Dim monat = 1
      While monat <= 12
         ' Immer 12
         Me.BuchungsMonateCollection.Add(monat)
         monat += 1
      End While
#End Region

      AddHandler Me.Document.PropertyChanged, AddressOf DocumentPropertyChangedEventHandler
   End Sub
#End Region

#Region "Document"
   Public ReadOnly Property Document As DocumentItem
#End Region

#Region "BuchungsMonat"
   Private ReadOnly Property BuchungsMonateCollection As New ObservableCollection(Of Integer)
   ''' <summary>
   ''' This must stay declared below BuchungsMonateCollection, because initializers run in
   ''' declaration order and the wrapper needs the collection to exist. Additions made later in the
   ''' constructor show through the read-only view.
   ''' </summary>
   Public ReadOnly Property BuchungsMonate As ReadOnlyObservableCollection(Of Integer) = New ReadOnlyObservableCollection(Of Integer)(BuchungsMonateCollection)
#End Region

#Region "BuchungsJahr"
   Private ReadOnly Property BuchungsJahreCollection As New ObservableCollection(Of Integer)
   Public ReadOnly Property BuchungsJahre As ReadOnlyObservableCollection(Of Integer) = New ReadOnlyObservableCollection(Of Integer)(BuchungsJahreCollection)
#End Region

#Region "RWErledigt"
   ''' <summary>
   ''' Ist RWErledigt im User Interface aktiviert
   ''' </summary>
   Public ReadOnly Property RWErledigtIsEnabled As Boolean
      Get
         If Not Me.Document.BelegartReferenceValue Is Nothing Then
            Return True
         Else
            Return False
         End If

      End Get
   End Property

   ''' <summary>
   ''' Werden die RW-Items (RWErledigt, Belegkreis, BuchungsMonat und BuchungsJahr) im User Interface aktiviert
   ''' </summary>
   Public ReadOnly Property RWItemsIsVisible As Boolean
      Get
         If Me.Document Is Nothing Then Return False
         ' Visible as soon as either reference value is set, unlike the IsEnabled flags, which
         ' need BelegartReferenceValue.
         Return Not Me.Document.BelegartReferenceValue Is Nothing Or Not Me.Document.BelegkreisReferenceValue Is Nothing
      End Get
   End Property
#End Region

#Region "Belegkreis"
   ''' <summary>
   ''' Ist Belegkreis im User Interface aktiviert
   ''' </summary>
   Public ReadOnly Property BelegkreisIsEnabled As Boolean
      Get
         ' Enabled only when BelegartReferenceValue is set and RWErledigt is explicitly False;
         ' Nothing or True both disable it.
         If Me.RWErledigtIsEnabled Then
            If Me.Document.RWErledigt.HasValue Then
               If Not Me.Document.RWErledigt.Value Then
                  Return True
               End If
            End If
         End If
         Return False
      End Get
   End Property
#End Region

#Region "BuchungsMonatIsEnabled"
   ''' <summary>
   ''' Ist BuchungsMonat im User Interface aktiviert
   ''' </summary>
   Public ReadOnly Property BuchungsMonatIsEnabled As Boolean
      Get
         Return Me.BelegkreisIsEnabled
      End Get
   End Property
#End Region

#Region "BuchungsJahrIsEnabled"
   ''' <summary>
   ''' Ist BuchungsJahr im User Interface aktiviert
   ''' </summary>
   Public ReadOnly Property BuchungsJahrIsEnabled As Boolean
      Get
         If Me.BuchungsMonatIsEnabled AndAlso Me.Document.RWAnzeigeJahr.HasValue Then
            Return True
         Else
            Return False
         End If
      End Get
   End Property
#End Region

#Region "DocumentPropertyChangedEventHandler"
   Private Sub DocumentPropertyChangedEventHandler(sender As Object, e As PropertyChangedEventArgs)
      Select Case e.PropertyName
         ' When a document type is chosen, missing RW values are filled from the provider and
         ' RWErledigt starts as False. When it is removed, all four dependent fields are cleared.
         ' Both steps are skipped while CopyPropertiesIsRunning, so copied values stay as they
         ' came, but the flags are re-raised either way.
         Case "BelegartReferenceValue"
            ' d.h. von "kein Beleg" zu "kein Beleg" ist eh klar,
            ' dass es "kein Belegkreis" ist.
            If Not Me.Document.CopyPropertiesIsRunning Then
               If Not Me.Document.BelegartReferenceValue Is Nothing Then

                  If Not Me.Document.RWAnzeigeJahr.HasValue Then
                     If Not Me.DataProvider.AktuellesBuchungsMonat.HasValue Then
                        ' Filling a default needs the provider's current value, so a provider
                        ' built with Nothing here makes choosing a document type throw.
                        Throw New InvalidOperationException("'AktuellesBuchungsMonat' not initialized.")
                     End If
                     Me.Document.RWAnzeigeJahr = Me.DataProvider.AktuellesBuchungsMonat
                  End If

                  Me.SetDefaultValueRWAnzeigeJahr()

                  If Not Me.Document.RWErledigt.HasValue Then
                     Me.Document.RWErledigt = False
                  End If
               Else
                  Me.Document.BelegkreisReferenceValue = Nothing
                  Me.Document.RWAnzeigeMonat = Nothing
                  Me.Document.RWAnzeigeJahr = Nothing
                  Me.Document.RWErledigt = Nothing
               End If
            End If
            Me.RaisePropertyChangedIsEnabled()

         Case "RWErledigt"
            Me.RaisePropertyChangedIsEnabled()
         Case "RWAnzeigeMonat"
            Me.RaisePropertyChangedIsEnabled()
            ' The flags are re-raised before this early return, so the UI also updates during a
            ' copy.
            If Me.Document.CopyPropertiesIsRunning Then Return

            ' A month without a year is cleared. If the month was cleared while a year exists,
            ' SetDefaultValueRWAnzeigeJahr fills it again.
            If Me.Document.RWAnzeigeJahr.HasValue Then

               Me.SetDefaultValueRWAnzeigeJahr()

            Else
               Me.Document.RWAnzeigeMonat = Nothing
            End If

      End Select
   End Sub
#End Region

#Region "RaisePropertyChangedIsEnabled"
   Private Sub RaisePropertyChangedIsEnabled()
      Me.OnPropertyChanged("RWErledigtIsEnabled")
      Me.OnPropertyChanged("BelegkreisIsEnabled")
      Me.OnPropertyChanged("BuchungsMonatIsEnabled")
      Me.OnPropertyChanged("BuchungsJahrIsEnabled")
   End Sub
#End Region

#Region "SetDefaultValueRWAnzeigeJahr"
   ''' <summary>
   ''' Leaves an existing RWAnzeigeMonat alone and only fills a missing one from the provider,
   ''' throwing when the provider has no value.
   ''' </summary>
   Private Sub SetDefaultValueRWAnzeigeJahr()
      If Not Me.Document.RWAnzeigeMonat.HasValue Then
         If Not Me.DataProvider.AktuellesBuchungsJahr.HasValue Then
            Throw New InvalidOperationException("'AktuellesBuchungsJahr' not initialized.")
         End If
         Me.Document.RWAnzeigeMonat = Me.DataProvider.AktuellesBuchungsJahr
      End If
   End Sub
#End Region
End Class


End Namespace
