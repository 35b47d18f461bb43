''' <summary>
''' Starts the network signature service for cash registers in ChipImNetzwerk mode, on the address and port of
''' the settings Host and Port (App.config), or of the arguments: MIVETIA.POS.RKSV.Service.exe [host [port]].
''' </summary>
Module Program

    Sub Main(args As String())
        Dim hostName = If(args.Length > 0, args(0), ConfigurationManager.AppSettings("Host"))
        Dim port = CInt(If(args.Length > 1, args(1), ConfigurationManager.AppSettings("Port")))
        Dim serviceHost = MIVETIA.POS.RKSV.RegKaService.Host(hostName, port)
        Console.WriteLine($"RKSV network signature service at http://{hostName}:{port}/RKSV/services/IRegKaService")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
