' Stand-in for the PC/SC library (pcsc-sharp, not served), with only the members that MIVETIA.POS.RKSV calls.
' There is no reader hardware here: the context lists one simulated reader, and connecting to it reaches the
' software signature card of SoftwareCard.vb, in this process.

Public Enum SCardScope
    System = 2
End Enum

Public Enum SCardShareMode
    [Shared] = 2
End Enum

Public Enum SCardProtocol
    Any = 3
End Enum

Public Enum SCardError
    InvalidHandle = &H80100003
    UnknownReader = &H80100009
    NoSmartcard = &H8010000C
End Enum

Public Class PCSCException
    Inherits Exception

    Public Sub New(err As SCardError)
        MyBase.New("PC/SC: " & err.ToString())
    End Sub
End Class

''' <summary>
''' A resource-manager context. Establish must be called before readers are listed or connected.
''' </summary>
Public Class SCardContext
    Implements IDisposable

    Public ReadOnly Property IsValid As Boolean

    Public Sub Establish(scope As SCardScope)
        _IsValid = True
    End Sub

    Public Function GetReaders() As String()
        If Not IsValid Then Throw New PCSCException(SCardError.InvalidHandle)
        Return {SoftwareCard.ReaderName}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _IsValid = False
    End Sub
End Class

''' <summary>Declared by the library's callers only; nothing is monitored.</summary>
Public Class SCardMonitor
End Class

Public Interface IContextFactory
End Interface

Public Class ContextFactory
    Implements IContextFactory

    Public Shared ReadOnly Property Instance As IContextFactory = New ContextFactory()
End Class

Namespace Iso7816

    ''' <summary>
    ''' A connection to the card in a reader; Transmit sends one command APDU and returns the response with its
    ''' two status bytes.
    ''' </summary>
    Public Class IsoReader
        Private ReadOnly _context As SCardContext
        Private _card As SoftwareCard

        Public Sub New(context As SCardContext, readerName As String, mode As SCardShareMode, protocol As SCardProtocol, connect As Boolean)
            _context = context
            If connect Then Me.Connect(readerName)
        End Sub

        Private Sub Connect(readerName As String)
            If Not _context.GetReaders().Contains(readerName) Then Throw New PCSCException(SCardError.UnknownReader)
            _card = SoftwareCard.InReader()
            If _card Is Nothing Then Throw New PCSCException(SCardError.NoSmartcard)
        End Sub

        Public Function Transmit(command As Byte()) As Byte()
            If Not _context.IsValid OrElse _card Is Nothing Then Throw New PCSCException(SCardError.InvalidHandle)
            Return _card.Process(command)
        End Function
    End Class

End Namespace
