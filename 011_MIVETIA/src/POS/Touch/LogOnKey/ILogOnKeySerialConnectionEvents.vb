' An IDispatch event interface for COM clients. Its fixed Guid and DispId 1 are what those clients
' bind to.
Imports System.Runtime.InteropServices

Namespace POS.Touch.LogOnKey

    <ComVisible(True)>
    <Guid("856FDE48-248E-46A0-9FF5-163FB327C485")>
    <InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface ILogOnKeySerialConnectionEvents


        <DispId(1)>
        Sub StateChanged(sender As Object, e As StateChangedEventArgs)

    End Interface


End Namespace
