' How a login key applies: none, Temporaer or Dauerhaft, with fixed values 0 to 2.
Namespace POS.Touch

    Public Enum LoginKeyAnwendungsArt
        None = 0
        Temporaer = 1
        Dauerhaft = 2

    End Enum

End Namespace
