''' <summary>
''' Wird aufgerufen, wenn Daten über den Bus gesendet 
''' wurden.
''' </summary>
''' <remarks></remarks>
Public Class APDUDataReceivedEventArgs
    Inherits EventArgs

    Private _objAPDUData As List(Of Byte)
    Public Property APDUData() As List(Of Byte)
        Get
            Return _objAPDUData
        End Get
        Set(ByVal value As List(Of Byte))
            _objAPDUData = value
        End Set
    End Property

    ''' <summary>
    ''' REAL Raw Daten. [(TLP)TLVQ.TLVQ.TLVQ] Mehrfach TLV/Q.
    ''' (NOTE: Leading00 für Append Data muß hier schon entfernt sein!!!!)
    ''' </summary>
    ''' <param name="APDUData"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal APDUData As List(Of Byte))
        ' The list is stored by reference, so later changes to it by the caller are visible
        ' through APDUData.
        Me.APDUData = APDUData
    End Sub
End Class
