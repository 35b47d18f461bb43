Namespace POS.Touch
    Public Enum AbschlussOption
        None
        ''' <summary>
        ''' SW sagt wenn InKassaBleiben: können sofort weiterarbeiten
        ''' </summary>
        ''' <remarks></remarks>
        InKassaBleiben

        ''' <summary>
        ''' Wenn KassaSchließen: Bei nächstem Start vom User wird gefragt: wie viel Geld ist in Kassa?				
        ''' </summary>
        ''' <remarks></remarks>
        KassaSchließen

        ''' <summary>
        ''' Implicit value 3, after None 0, InKassaBleiben 1 and KassaSchließen 2.
        ''' </summary>
        ProgrammBenenden

    End Enum
End Namespace
