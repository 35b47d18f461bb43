Imports System.ComponentModel

Public Interface IBindingObjectBase
    Inherits INotifyPropertyChanged
End Interface
