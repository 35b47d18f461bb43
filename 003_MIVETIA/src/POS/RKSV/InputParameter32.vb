' A COM-visible settings holder that carries an access type, user name, card reader, password,
' port, server name and a logging flag as plain get/set properties. Every setter stores its value
' as given, with no checks or conversion, so callers must supply valid values themselves.
Imports System.Runtime.InteropServices
Namespace POS.RKSV

    ''' <summary>
    ''' The fixed Guid keeps the COM class identity stable across builds. AutoDual exposes the
    ''' properties as a dual interface whose layout follows member order, so inserting or reordering
    ''' properties changes what early-bound clients see.
    ''' </summary>
    <Guid("1929A2BD-46E3-42EC-A4EE-AFA2EE74C9C7"), ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual)> _
    Public Class InputParameter32

        ''' <summary>
        ''' Until it is set, this is Chip, because that enum member has the value 0.
        ''' </summary>
        Private _Art As ZugriffsArt32
        Private _Benutzername As String
        Private _KartenLeser As String
        Private _Passwort As String
        Private _Port As String
        Private _ServerName As String
        ''' <summary>
        ''' Until it is set, this is False; the string fields stay Nothing until assigned.
        ''' </summary>
        Private _Logging As Boolean

        Public Property Art As ZugriffsArt32
            Get
                Return _Art
            End Get
            Set(value As ZugriffsArt32)
                _Art = value
            End Set
        End Property

        Public Property Benutzername As String
            Get
                Return _Benutzername
            End Get
            Set(value As String)
                _Benutzername = value
            End Set
        End Property

        Public Property KartenLeser As String
            Get
                Return _KartenLeser
            End Get
            Set(value As String)
                _KartenLeser = value
            End Set
        End Property

        Public Property Passwort As String
            Get
                Return _Passwort
            End Get
            Set(value As String)
                _Passwort = value
            End Set
        End Property

        Public Property Port As String
            Get
                Return _Port
            End Get
            Set(value As String)
                _Port = value
            End Set
        End Property

        Public Property ServerName As String
            Get
                Return _ServerName
            End Get
            Set(value As String)
                _ServerName = value
            End Set
        End Property

        Public Property Logging As Boolean
            Get
                Return _Logging
            End Get
            Set(value As Boolean)
                _Logging = value
            End Set
        End Property
    End Class

End Namespace
