' Lists the ways search conditions can be joined: none, And, or Or.
Namespace Query

    Public Enum ParameterCondition
        None
        [And]
        [Or]
    End Enum

End Namespace
