Namespace Query

    ''' <summary>
    ''' Auflistung der Vergleichsoperatoren für die Suchabfragen
    ''' </summary>
    Public Enum QueryOperator
        ''' <summary>
        ''' Being first, None is the default of an unset operator field.
        ''' </summary>
        None
        Equal
        NotEqual
        IsNull
        IsNotNull
        BeginsWith
        Contains
        GreaterThan
        GreaterThanOrEqual
        LowerThan
        LowerThanOrEqual
    End Enum

End Namespace
