' Item flags Selektiert, Exkludiert and Enabled, each readable and settable.
Namespace MehrfachZuordnung
Public Interface IMehrfachZuordnung
    Property Selektiert As Boolean
    Property Exkludiert As Boolean
    Property Enabled As Boolean

End Interface
End Namespace
