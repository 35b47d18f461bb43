''' <summary>
''' Lists the card readers with the certificate serial (hex) of the card in each; a reader without a card has an
''' empty serial.
''' </summary>
Public NotInheritable Class CashRegisterUtil

    Private Sub New()
    End Sub

    Public Shared Function GetReaderNames() As ResultKartenLeser()
        SyncLock Sicherheitsverordnung.SyncLockObject
            Using context As New SCardContext()
                context.Establish(SCardScope.System)
                Return GetReaderNames(context)
            End Using
        End SyncLock
    End Function

    ''' <summary>Uses the caller's open context, inside the caller's lock.</summary>
    Public Shared Function GetReaderNames(Context As SCardContext) As ResultKartenLeser()
        Return Context.GetReaders().Select(Function(name) New ResultKartenLeser With {.Name = name, .Seriennummer = ReadSerial(Context, name)}).ToArray()
    End Function

    ''' <summary>The readers of the machine that runs the network signature service.</summary>
    Public Shared Function GetReaderNames(ServerName As String, Port As String) As ResultKartenLeser()
        Return RKSVServiceClient.CreateChannel(Of IRegKaService)(ServerName, CInt(Port)).GetKartenleser()
    End Function

    Private Shared Function ReadSerial(Context As SCardContext, Reader As String) As String
        Try
            Return CashRegisterSmartCardFactory.createInstance(New IsoReader(Context, Reader, SCardShareMode.Shared, SCardProtocol.Any, True)).readCertificateSerialHex()
        Catch ex As PCSCException
            Return String.Empty
        End Try
    End Function

End Class
