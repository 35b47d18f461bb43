''' <summary>
''' Adds no members; business objects get PropertyChanged through INotifyPropertyChanged.
''' </summary>
Public Interface IBindingObjectBase
    Inherits INotifyPropertyChanged
End Interface
