' Button kinds, implicitly numbered 0 to 4. ButtonHinzufuegen marks the admin-mode "+" button.
Namespace POS.Touch

    Public Enum NavigationsButtonType
        None
        Favorit
        Warengruppe
        Uebersicht
        ButtonHinzufuegen


    End Enum

End Namespace
