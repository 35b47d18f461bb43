' A COM-visible result record that pairs a card reader's name with its serial number, exposed
' through an AutoDual class interface under a fixed Guid.
Imports System.Runtime.InteropServices
Namespace POS.RKSV

    <Guid("550DE155-CAD2-4509-862D-11C27B9FB289"), ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual)> _
    Public Class ResultKartenleser32
        Private _Name As String
        Private _Seriennumer As String

        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        Public Property Seriennumer() As String
            Get
                Return _Seriennumer
            End Get
            Set(ByVal value As String)
                _Seriennumer = value
            End Set
        End Property

        ''' <summary>
        ''' The reader displays by its name wherever ToString is called, such as in a list. This
        ''' returns Nothing if Name was never set.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
End Namespace
