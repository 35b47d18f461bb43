Namespace POS.Fakt32.Data

    ''' <summary>
    ''' Passwords of the user database (Benutzernamen.Kennwort) are stored as hex of the text's
    ''' UTF-8 bytes, each XOR-ed with the key's bytes in turn.
    ''' </summary>
    Public NotInheritable Class FaktKennwortEncoder

        Private Sub New()
        End Sub

        Public Shared Function Entschluesseln(Key As String, Text As String) As String
            If String.IsNullOrEmpty(Text) Then Return String.Empty
            Dim Bytes = Enumerable.Range(0, Text.Length \ 2).Select(Function(i) Convert.ToByte(Text.Substring(i * 2, 2), 16)).ToArray()
            Return Encoding.UTF8.GetString(Umkehren(Key, Bytes))
        End Function

        Private Shared Function Umkehren(Key As String, Bytes As Byte()) As Byte()
            Dim KeyBytes = Encoding.UTF8.GetBytes(Key)
            Return Bytes.Select(Function(x, i) CByte(x Xor KeyBytes(i Mod KeyBytes.Length))).ToArray()
        End Function

    End Class

End Namespace
