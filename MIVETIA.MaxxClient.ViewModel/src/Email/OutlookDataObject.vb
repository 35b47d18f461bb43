' Recognises Outlook drag-and-drop data in a WPF IDataObject and extracts it as named byte
' streams. Outlook data is recognised by a fixed set of clipboard formats with no file drop
' present, and message drags need more formats than attachment drags. GetEmailDataItems reads the
' file names from the FileGroupDescriptor and, by the same index, each FileContents entry through
' the COM IDataObject, turning a stream, HGLOBAL or storage medium into a MemoryStream. Each pair
' becomes an EmailDataItem, which for message drags also parses the content with MsgReader for an
' address and a sent date.
Imports System
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices.ComTypes
Imports System.Runtime.InteropServices
Imports System.Windows
Imports MsgReader.Outlook

Namespace Email
    Public NotInheritable Class OutlookDataObject
        Private Sub New()
            ' Prevent creating instances of this class.
        End Sub

        ''' <summary>
        ''' Frees a medium returned by the COM GetData; used for the HGLOBAL case.
        ''' </summary>
        <DllImport("ole32.dll")>
        Private Shared Sub ReleaseStgMedium(ByRef pmedium As STGMEDIUM)
        End Sub

        Public Shared Function IsOutlookDataObject(data As System.Windows.IDataObject) As Boolean
            ' The message format set contains all four attachment formats, so a message drag
            ' passes both checks.
            If IsOutlookMessageDataObject(data) Then Return True

            If IsOutlookAttachementDataObject(data) Then Return True

            Return False
        End Function

        Private Shared Function IsOutlookMessageDataObject(data As System.Windows.IDataObject) As Boolean

            ' Files cannot come from Outlook
            If data.GetDataPresent(DataFormats.FileDrop) Then Return False

            Dim requiredFormats = New String() {
                "RenPrivateSourceFolder",
                "RenPrivateMessages",
                "RenPrivateItem",
                "FileGroupDescriptor",
                "FileGroupDescriptorW",
                "FileContents",
                "Object Descriptor"}

            ' All seven formats must be present; one missing format means the drag is not a
            ' message.
            Return requiredFormats.All(Function(requiredFormat) data.GetDataPresent(requiredFormat))
        End Function

        Private Shared Function IsOutlookAttachementDataObject(data As System.Windows.IDataObject) As Boolean

            ' Files cannot come from Outlook
            If data.GetDataPresent(DataFormats.FileDrop) Then Return False

            Dim requiredFormats = New String() {
                "RenPrivateItem",
                "FileGroupDescriptor",
                "FileGroupDescriptorW",
                "FileContents"}

            Return requiredFormats.All(Function(requiredFormat) data.GetDataPresent(requiredFormat))
        End Function

        ''' <summary>
        ''' Gets the Email items of the specified, or current, data object. 
        ''' </summary>	
        ''' <param name="data">The data object to retrieve Email items from.</param>	
        Public Shared Function GetEmailDataItems(data As System.Windows.IDataObject) As IEnumerable(Of EmailDataItem)
            ' Non-Outlook data yields an empty list. The i-th file name is paired with
            ' FileContents entry i. emailItem is true only for message drags and tells
            ' EmailDataItem whether to parse the content.
            Dim items As New List(Of EmailDataItem)
            If IsOutlookDataObject(data) = False Then Return items
            Dim emailItem As Boolean = IsOutlookMessageDataObject(data)
            Dim fileNames As String() = GetFileNames(data)

            For i As Integer = 0 To fileNames.Length - 1
                items.Add(New EmailDataItem(fileNames(i), GetData(data, "FileContents", i), emailItem))
            Next i

            Return items
        End Function

        Private Shared Function GetFileNames(data As System.Windows.IDataObject) As String()

            ' it is also possible to get the file names, this is just a simpler way of doing it
            '	which I find more convenient
            Dim pFileGroupDescriptor = IntPtr.Zero
            Dim fileNames As String()

            Try
                '
                ' get the file group descriptor
                '
                Dim mem = DirectCast(data.GetData("FileGroupDescriptor", True), MemoryStream)
                ' The descriptor bytes are copied to unmanaged memory so they can be marshalled
                ' into the native structures.
                Dim fileGroupDescriptor As Byte() = New Byte(CInt(mem.Length) - 1) {}
                mem.Read(fileGroupDescriptor, 0, fileGroupDescriptor.Length)
                mem.Close()

                '
                ' allocated enough memory
                '
                pFileGroupDescriptor = Marshal.AllocHGlobal(fileGroupDescriptor.Length)
                Marshal.Copy(fileGroupDescriptor, 0, pFileGroupDescriptor, fileGroupDescriptor.Length)

                '
                ' marshal data into a struct and get the number of files contained
                ' within the group descriptor
                '
                Dim fgd = DirectCast(Marshal.PtrToStructure(pFileGroupDescriptor, GetType(NativeMethods.FILEGROUPDESCRIPTORA)), NativeMethods.FILEGROUPDESCRIPTORA)

                '
                ' now go through each of the FILEDESCRIPTOR objects that
                ' are contained at the end of the FILEGROUPDESCRIPTOR object
                '
                fileNames = New String(CInt(fgd.cItems) - 1) {}

                ' The FILEDESCRIPTORA entries follow the 4-byte item count, and each step advances
                ' by one marshalled descriptor. With two items, they start at offset 4 and at 4
                ' plus that size.
                Dim pFileDescriptor As IntPtr = pFileGroupDescriptor + Marshal.SizeOf(GetType(UInteger))

                For fileDescriptorIndex As Integer = 0 To CInt(fgd.cItems) - 1
                    Dim fd = CType(Marshal.PtrToStructure(pFileDescriptor, GetType(NativeMethods.FILEDESCRIPTORA)), NativeMethods.FILEDESCRIPTORA)

                    '
                    ' get the file name
                    '
                    fileNames(fileDescriptorIndex) = fd.cFileName
                    '
                    ' move on to the next FILEDESCRIPTOR
                    '
                    pFileDescriptor += Marshal.SizeOf(fd)
                Next fileDescriptorIndex
            Finally
                '
                ' make sure the memory is free even if there is an error
                '
                Marshal.FreeHGlobal(pFileGroupDescriptor)
            End Try
            Return fileNames

        End Function

        ''' <summary>
        ''' Goes through the COM interface because the WPF GetData has no index parameter to pick
        ''' one file of a multi-file FileContents. Each supported medium is copied into a new
        ''' MemoryStream. Any other medium yields Nothing, which EmailDataItem stores as its
        ''' ContentStream.
        ''' </summary>
        Private Shared Function GetData(data As System.Windows.IDataObject, format As String, index As Integer) As MemoryStream
            '
            ' see for info on file contents: 
            '	http://msdn.microsoft.com/library/en-us/winui/winui/windowsuserinterface/dataexchange/clipboard/clipboardformats.asp
            '
            '
            ' setup the file contents request
            '
            Dim ifdo As New FORMATETC()
            ' Registered format Ids are Integers, but cfFormat is a Short. The low two bytes are
            ' reinterpreted, so an Id above 32767 turns negative but keeps its bits, and the
            ' HGLOBAL case masks with &HFFFF to recover it.
            ifdo.cfFormat = BitConverter.ToInt16(BitConverter.GetBytes(DataFormats.GetDataFormat(format).Id), 0)
            ifdo.dwAspect = DVASPECT.DVASPECT_CONTENT
            ' lindex picks the file within the group. Offering three mediums lets the source use
            ' whichever one it supports.
            ifdo.lindex = index
            ifdo.ptd = New IntPtr(0)
            ifdo.tymed = TYMED.TYMED_HGLOBAL Or TYMED.TYMED_ISTREAM Or TYMED.TYMED_ISTORAGE
            '
            ' get the actual data
            '
            Dim medium As New STGMEDIUM()
            CType(data, ComTypes.IDataObject).GetData(ifdo, medium)

            Select Case medium.tymed
                Case TYMED.TYMED_ISTREAM
                    Dim iStream As IStream = Nothing
                    Try

                        ' The raw pointer's reference is released once the runtime wrapper holds
                        ' its own. The stream is then sized through Stat and read whole into one
                        ' buffer.
                        iStream = CType(Marshal.GetObjectForIUnknown(medium.unionmember), IStream)
                        Marshal.Release(medium.unionmember)
                        Dim iStreamStat = New ComTypes.STATSTG()
                        iStream.Stat(iStreamStat, 0)
                        Dim buffer As Byte() = New Byte(CInt(iStreamStat.cbSize) - 1) {}
                        iStream.Read(buffer, buffer.Length, IntPtr.Zero)

                        Return New MemoryStream(buffer)
                    Finally
                        Marshal.ReleaseComObject(iStream)
                    End Try

                Case TYMED.TYMED_HGLOBAL
                    Try
                        ' Converts the HGLOBAL using the WPF data object's non-public _innerData
                        ' field and GetDataFromHGLOBLAL method, found by reflection, so this
                        ' branch depends on those internal names. The medium is freed in Finally
                        ' either way.
                        Dim innerData As System.Windows.IDataObject = CType(data.[GetType]().GetField("_innerData", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(data), System.Windows.IDataObject)
                        Return CType(innerData.GetType().GetMethod("GetDataFromHGLOBLAL", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(innerData, New Object() {DataFormats.GetDataFormat(ifdo.cfFormat And &HFFFF).Name, medium.unionmember}), MemoryStream)
                    Finally
                        ReleaseStgMedium(medium)
                    End Try

                Case TYMED.TYMED_ISTORAGE
                    Dim iStorage As NativeMethods.IStorage = Nothing
                    Dim compoundFile As NativeMethods.IStorage = Nothing
                    Dim iLockBytes As NativeMethods.ILockBytes = Nothing

                    Try
                        iStorage = CType(Marshal.GetObjectForIUnknown(medium.unionmember), NativeMethods.IStorage)
                        Marshal.Release(medium.unionmember)

                        '
                        ' copy the storage to our compound file
                        '
                        iLockBytes = NativeMethods.CreateILockBytesOnHGlobal(IntPtr.Zero, True)
                        ' The storage is copied into a new compound file on the HGLOBAL-backed
                        ' ILockBytes. It is then flushed and committed so the bytes are complete
                        ' before they are read back from offset 0 at their Stat size.
                        compoundFile = NativeMethods.StgCreateDocfileOnILockBytes(iLockBytes, 4114UI, 0UI)
                        iStorage.CopyTo(0, Nothing, IntPtr.Zero, compoundFile)
                        iLockBytes.Flush()
                        compoundFile.Commit(0)

                        '
                        ' now get a stream from the storage
                        '
                        Dim stat = New ComTypes.STATSTG()
                        iLockBytes.Stat(stat, 1)

                        Dim buffer As Byte() = New Byte(CInt(stat.cbSize) - 1) {}
                        iLockBytes.ReadAt(0, buffer, buffer.Length, Nothing)

                        Return New MemoryStream(buffer)

                    Finally
                        ' All three COM objects are released whether the copy succeeded or not.
                        Marshal.ReleaseComObject(compoundFile)
                        Marshal.ReleaseComObject(iLockBytes)
                        Marshal.ReleaseComObject(iStorage)
                    End Try

                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Represents an EmailItem, with its content and name.
        ''' </summary>
        Public Class EmailDataItem
            Private _FileName As String

            Public ReadOnly ContentStream As MemoryStream

            ''' <summary>
            ''' Parses only message drags, reading the stream as a .msg with MsgReader. Without
            ''' headers, which the comment ties to mail sent from the own mailbox, the address is
            ''' the single recipient's when there is exactly one; otherwise it is the sender's.
            ''' Exceptions are swallowed, so whatever was not yet set stays Nothing while the name
            ''' and content remain.
            ''' </summary>
            Friend Sub New(fileName As String, contentStream As MemoryStream, isEmailItem As Boolean)
                _FileName = fileName
                Me.ContentStream = contentStream
                If isEmailItem = False Then Exit Sub
                Try
                    Using mMsg As New Storage.Message(CType(contentStream, Stream), FileAccess.Read)
                        'Absender
                        If mMsg.Headers Is Nothing Then
                            'Gesendet von eigenem Postfach
                            If mMsg.Recipients.Count = 1 Then
                                _EmailAddress = mMsg.Recipients.First.Email
                            End If
                        Else
                            _EmailAddress = mMsg.Sender.Email
                        End If

                        ' A missing SentOn gives Nothing through the null-conditional.
                        _EmailDateTime = mMsg.SentOn?.LocalDateTime
                    End Using
                Catch ex As Exception

                End Try
            End Sub

            Public ReadOnly Property FileName As String
                Get
                    Return _FileName
                End Get
            End Property

            Private _EmailDateTime As Date?

            Public ReadOnly Property EmailDateTime As Date?
                Get
                    Return _EmailDateTime
                End Get
            End Property

            Private _EmailAddress As String

            Public ReadOnly Property EmailAddress As String
                Get
                    Return _EmailAddress
                End Get
            End Property

            Public ReadOnly Property Content As Byte()
                Get
                    ' Returns a fresh copy of the whole stream on each call, independent of the
                    ' stream's position.
                    Return ContentStream.ToArray()
                End Get
            End Property


        End Class

    End Class
End Namespace
