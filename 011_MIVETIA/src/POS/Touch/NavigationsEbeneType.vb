' The navigation level being used, with fixed values 0 to 3.
Namespace POS.Touch

    Public Enum NavigationsEbeneType
        None = 0
        NavigationsButton = 1
        ProduktButton = 2
        ProduktSuche = 3
    End Enum

End Namespace
