Namespace Email
    ''' <summary>
    ''' The Windows shell and OLE declarations that OutlookDataObject reads dropped Outlook items
    ''' with (Windows only).
    ''' </summary>
    Friend NotInheritable Class NativeMethods
        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, since it holds only
        ''' shared declarations and nested types.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Sequential layout maps fields to the native block by position. SizeConst 1 makes the
        ''' marshaller fill fgd with only the first descriptor, so when cItems is above one the
        ''' further descriptors lie in memory right after it and must be read from there.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure FILEGROUPDESCRIPTORA
            Public cItems As UInteger
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)>
            Public fgd As FILEDESCRIPTORA()
        End Structure

        ''' <summary>
        ''' The ANSI character set makes cFileName a fixed buffer of 260 single-byte characters. The
        ''' fields must stay in this order and with these sizes, because their positions must match
        ''' the native descriptor.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
        Public Structure FILEDESCRIPTORA
            Public dwFlags As UInteger
            Public clsid As Guid
            Public sizelCx As Integer
            Public sizelCy As Integer
            Public pointlX As Integer
            Public pointlY As Integer
            Public dwFileAttributes As UInteger
            Public ftCreationTime As ComTypes.FILETIME
            Public ftLastAccessTime As ComTypes.FILETIME
            Public ftLastWriteTime As ComTypes.FILETIME
            ''' <summary>
            ''' The file size comes as two 32-bit halves, so the full size is nFileSizeHigh * 2^32 +
            ''' nFileSizeLow. For example, high 1 and low 0 give 4294967296 bytes.
            ''' </summary>
            Public nFileSizeHigh As UInteger
            Public nFileSizeLow As UInteger
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
            Public cFileName As String
        End Structure

        ''' <summary>
        ''' COM calls an interface's methods by their slot, not by name, so these declarations must
        ''' keep this order. The Guid is the interface identifier that COM is asked for when the
        ''' object is cast to this interface.
        ''' </summary>
        <ComImport, Guid("0000000B-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Public Interface IStorage
            Function CreateStream(<MarshalAs(UnmanagedType.LPWStr)> pwcsName As String, grfMode As UInteger, reserved1 As UInteger, reserved2 As UInteger) As ComTypes.IStream
            Function OpenStream(<MarshalAs(UnmanagedType.LPWStr)> pwcsName As String, reserved1 As IntPtr, grfMode As UInteger, reserved2 As UInteger) As ComTypes.IStream
            Function CreateStorage(<MarshalAs(UnmanagedType.LPWStr)> pwcsName As String, grfMode As UInteger, reserved1 As UInteger, reserved2 As UInteger) As IStorage
            Function OpenStorage(<MarshalAs(UnmanagedType.LPWStr)> pwcsName As String, pstgPriority As IntPtr, grfMode As UInteger, snbExclude As IntPtr, reserved As UInteger) As IStorage
            Sub CopyTo(ciidExclude As UInteger, <MarshalAs(UnmanagedType.LPArray)> rgiidExclude As Guid(), snbExclude As IntPtr, pstgDest As IStorage)
            Sub MoveElementTo(<MarshalAs(UnmanagedType.LPWStr)> pwcsName As String, pstgDest As IStorage, <MarshalAs(UnmanagedType.LPWStr)> pwcsNewName As String, grfFlags As UInteger)
            Sub Commit(grfCommitFlags As UInteger)
            Sub Revert()
            Sub EnumElements(reserved1 As UInteger, reserved2 As IntPtr, reserved3 As UInteger, ByRef ppenum As Object)
            Sub DestroyElement(<MarshalAs(UnmanagedType.LPWStr)> pwcsName As String)
            Sub RenameElement(<MarshalAs(UnmanagedType.LPWStr)> pwcsOldName As String, <MarshalAs(UnmanagedType.LPWStr)> pwcsNewName As String)
            Sub SetElementTimes(<MarshalAs(UnmanagedType.LPWStr)> pwcsName As String, pctime As ComTypes.FILETIME, patime As ComTypes.FILETIME, pmtime As ComTypes.FILETIME)
            Sub SetClass(ByRef clsid As Guid)
            Sub SetStateBits(grfStateBits As UInteger, grfMask As UInteger)
            Sub Stat(ByRef pstatstg As ComTypes.STATSTG, grfStatFlag As UInteger)
        End Interface

        ''' <summary>
        ''' ILockBytes is the byte array that a compound file sits on. As with IStorage, the member
        ''' order fixes which slot each call reaches.
        ''' </summary>
        <ComImport, Guid("0000000A-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Public Interface ILockBytes
            ''' <summary>
            ''' SizeParamIndex 2 tells the marshaller that cb, the third parameter, gives how many
            ''' bytes pv holds.
            ''' </summary>
            Sub ReadAt(ulOffset As Long, <Out, MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=2)> pv As Byte(), cb As Integer, pcbRead As IntPtr)
            Sub WriteAt(ulOffset As Long, pv As IntPtr, cb As Integer, pcbWritten As IntPtr)
            Sub Flush()
            Sub SetSize(cb As Long)
            Sub LockRegion(libOffset As Long, cb As Long, dwLockType As Integer)
            Sub UnlockRegion(libOffset As Long, cb As Long, dwLockType As Integer)
            Sub Stat(ByRef pstatstg As ComTypes.STATSTG, grfStatFlag As Integer)
        End Interface

        ''' <summary>
        ''' With PreserveSig False, a failing HRESULT is thrown as an exception and the last out
        ''' parameter becomes the return value. Passing IntPtr.Zero as hGlobal lets the call
        ''' allocate new memory, and fDeleteOnRelease True frees it when the object is released.
        ''' </summary>
        <DllImport("ole32.dll", PreserveSig:=False)>
        Public Shared Function CreateILockBytesOnHGlobal(hGlobal As IntPtr, fDeleteOnRelease As Boolean) As ILockBytes
        End Function

        ''' <summary>
        ''' Together with CreateILockBytesOnHGlobal, this gives a compound file kept wholly in
        ''' memory, with the same PreserveSig handling of failures.
        ''' </summary>
        <DllImport("ole32.dll", PreserveSig:=False)>
        Public Shared Function StgCreateDocfileOnILockBytes(plkbyt As ILockBytes, grfMode As UInteger, reserved As UInteger) As IStorage
        End Function
    End Class
End Namespace
