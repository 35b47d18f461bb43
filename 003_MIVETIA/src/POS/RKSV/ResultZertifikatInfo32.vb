' A COM-visible result record that holds a certificate's serial number and the name it was issued
' to, as plain strings with no checks.
Imports System.Runtime.InteropServices
Namespace POS.RKSV

    ''' <summary>
    ''' ToString is not overridden here, unlike in the card reader result, so displaying the object
    ''' shows its type name.
    ''' </summary>
    <Guid("3F9847BB-FAA4-4E1A-BEB3-BB33D03257CF"), ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual)> _
    Public Class ResultZertifikatInfo32
        Private _Seriennummer As String
		Private _AusgestelltFuer As String

        Public Property Seriennummer() As String
            Get
                Return _Seriennummer
            End Get
            Set(ByVal value As String)
                _Seriennummer = value
            End Set
        End Property

        Public Property AusgestelltFuer() As String
            Get
                Return _AusgestelltFuer
            End Get
            Set(ByVal value As String)
                _AusgestelltFuer = value
            End Set
        End Property
    End Class
End Namespace
