' COM-visible IDispatch interface whose single member, SendEventData at dispatch ID 1, passes an
' integer type code and untyped data.
Imports System.Runtime.InteropServices

Namespace POS.Fakt32.Client
    <Guid("2F703C5D-964B-4BFD-8CDA-1FB5B3DAD8AC")>
    <ComVisible(True)>
    <InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface IPOSClient32Events
        <DispId(1)>
        Sub SendEventData(ByVal DataType As Integer, ByVal Data As Object)

    End Interface
End Namespace
