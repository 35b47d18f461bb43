' Stores a window's position, size and maximised state and round-trips it through JSON with
' Newtonsoft.Json. Because the class is marked DataContract, only the DataMember properties are
' written. ID is therefore left out of the JSON and comes back as zero after FromJson.
Option Explicit On
Option Strict On

Imports Newtonsoft.Json
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices
<Guid("B0ECBE8F-BE8E-4919-9518-61EBDE98CB0F"), _
ClassInterface(ClassInterfaceType.None), _
ComVisible(True), _
DataContract>
Public Class WindowSettings32_DTO : Implements IWindowSettings32_DTO
    ''' <summary>
    ''' The two locks are separate, so a serialisation never waits on a deserialisation, only on
    ''' other serialisations.
    ''' </summary>
    Private Shared _syncLockToJson As New Object
    Private Shared _syncLockFromJson As New Object

    Public Property ID() As Integer Implements IWindowSettings32_DTO.ID

    <DataMember>
    Public Property Left() As Integer Implements IWindowSettings32_DTO.Left

    <DataMember>
    Public Property Top() As Integer Implements IWindowSettings32_DTO.Top

    <DataMember>
    Public Property Height() As Integer Implements IWindowSettings32_DTO.Height

    <DataMember>
    Public Property Width() As Integer Implements IWindowSettings32_DTO.Width

    <DataMember>
    Public Property Maximized() As Boolean Implements IWindowSettings32_DTO.Maximized

    <DataMember>
    Public Property MaximizedTop() As Integer Implements IWindowSettings32_DTO.MaximizedTop

    <DataMember>
    Public Property MaximizedLeft() As Integer Implements IWindowSettings32_DTO.MaximizedLeft

    Public Shared Function ToJson(windowSettings As WindowSettings32_DTO) As String
        SyncLock _syncLockToJson
            Return JsonConvert.SerializeObject(windowSettings)
        End SyncLock
    End Function

    Public Shared Function FromJson(json As String) As WindowSettings32_DTO
        SyncLock _syncLockFromJson
            Dim windowSettings As New WindowSettings32_DTO
            ' Members missing from the JSON keep their default values, for example 0 for Left or
            ' False for Maximized.
            Return JsonConvert.DeserializeObject(Of WindowSettings32_DTO)(json)
        End SyncLock
    End Function
End Class
