' Kinds of LaufkundschafInfo: none, a text, or Leerzeilen.
Namespace POS.Touch

    Public Enum LaufkundschafInfoArt

        None = 0
        Text = 1

        Leerzeilen = 2

    End Enum

End Namespace
