' Provides shared encoding helpers for the signing code: UTF-8 bytes, Base64 and Base64URL
' conversion, SHA-256 hashing, taking a leading run of bytes and reading one JSON field. The
' private constructor keeps the class from being instantiated.
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public NotInheritable Class Convert
    ' No instance
    Private Sub New()
    End Sub
    Public Shared Function ToUtf8Bytes(ByVal Input As String) As Byte()
        Return Encoding.UTF8.GetBytes(Input)
    End Function
    Public Shared Function ToBase64Bytes(ByVal Input As String) As Byte()
        Return System.Convert.FromBase64String(Input)
    End Function

    ''' <summary>
    ''' Restores the standard alphabet and padding. For example, "ab-_xy" has length 6, so Mod 4
    ''' gives 2 and "==" is appended. A remainder of 1 cannot come from valid Base64URL, so it
    ''' throws.
    ''' </summary>
    Public Shared Function Base64URLToBase64(Base64URL As String) As String
        Dim b64 As String = Base64URL
        b64 = b64.Replace("-"c, "+"c)
        b64 = b64.Replace("_"c, "/"c)
        Select Case b64.Length Mod 4
            Case 0
            Case 2 : b64 &= "=="
            Case 3 : b64 &= "="
            Case Else : Throw New ArgumentException("Illegal base64url string!")
        End Select
        Return b64
    End Function
    Public Shared Function ToBase64(Text As String) As String
        Return ToBase64(ToUtf8Bytes(Text))
    End Function

    Public Shared Function ToBase64(Input As Byte()) As String
        Return System.Convert.ToBase64String(Input)
    End Function

    ''' <summary>
    ''' Strips the padding and swaps the alphabet. For example, bytes FB FF give "+/8=", which
    ''' becomes "-_8".
    ''' </summary>
    Public Shared Function ToBase64URL(Input As Byte()) As String
        Dim base64url As New StringBuilder(ToBase64(Input).TrimEnd("="c))
        base64url.Replace("+"c, "-"c)
        base64url.Replace("/"c, "_"c)

        Return base64url.ToString
    End Function
    Public Shared Function ToBase64URL(Text As String) As String
        Return ToBase64URL(ToUtf8Bytes(Text))
    End Function
    ''' <summary>
    ''' Hashes the UTF-8 bytes of Text, which always yields 32 bytes.
    ''' </summary>
    Public Shared Function EncodeSHA256(ByVal Text As String) As Byte()
        Dim txt As Byte() = ToUtf8Bytes(Text)
        Dim hash As Byte()
        Using sha256 As New System.Security.Cryptography.SHA256Managed
            hash = sha256.ComputeHash(txt)
        End Using
        Return hash
    End Function
    ''' <summary>
    ''' Copies the first Anzahl bytes. An Anzahl of 0 gives an empty array, and Array.Copy throws
    ''' when Anzahl exceeds Input's length.
    ''' </summary>
    Public Shared Function ExtractBytes(ByVal Anzahl As Integer, Input As Byte()) As Byte()
        Dim temp As Byte() = New Byte(Anzahl - 1) {}
        Array.Copy(Input, temp, Anzahl)

        Return temp
    End Function

    ''' <summary>
    ''' The root must be a JSON object, and Key is treated as a JSONPath. When the key is missing,
    ''' SelectToken returns Nothing and ToString throws.
    ''' </summary>
    Public Shared Function ExtractStringFromJson(Json As String, Key As String) As String
        Dim jsonRes As JToken = JObject.Parse(Json)
        Return jsonRes.SelectToken(Key).ToString()
    End Function
End Class
