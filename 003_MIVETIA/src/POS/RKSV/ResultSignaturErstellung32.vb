Imports System.Runtime.InteropServices
Imports MIVETIA.POS.RKSV
Namespace POS.RKSV

	''' <summary>
	''' The fixed Guid and the AutoDual member order form the COM contract. Changing the Guid, or
	''' reordering, adding or removing members, breaks compiled callers.
	''' </summary>
	<Guid("72194FFC-CE28-4289-A719-C3629853738B"), ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual)> _
	Public Class ResultSignaturErstellung32

		''' <summary>
		''' Holds whatever array the setter receives, and the getter returns that same reference, so
		''' changing its bytes changes what every later reader sees.
		''' </summary>
		Private _QRCode As Byte()
		''' <summary>
		''' Each string field stays Nothing until its setter runs; no property validates input, so
		''' empty or Nothing values pass through unchanged.
		''' </summary>
		Private _SeriennummerZertifikat As String
		Private _Signatur As String
		''' <summary>
		''' Starts as False, so readers cannot tell an unset value from an explicit False.
		''' </summary>
		Private _SicherheitseinrichtungAusgefallen As Boolean
		Private _MaschinenlesbarerCode As String

		Public Property QRCode As Byte()
			Get
				Return _QRCode
			End Get
			Set(ByVal value As Byte())
				_QRCode = value
			End Set
		End Property

		Public Property SeriennummerZertifikat() As String
			Get
				Return _SeriennummerZertifikat
			End Get
			Set(ByVal value As String)
				_SeriennummerZertifikat = value
			End Set
		End Property

		Public Property Signatur() As String
			Get
				Return _Signatur
			End Get
			Set(ByVal value As String)
				_Signatur = value
			End Set
		End Property

		Public Property SicherheitseinrichtungAusgefallen() As Boolean
			Get
				Return _SicherheitseinrichtungAusgefallen
			End Get
			Set(ByVal value As Boolean)
				_SicherheitseinrichtungAusgefallen = value
			End Set
		End Property

		''' <summary>
		''' The value returned is exactly the last value set, as with the other properties.
		''' </summary>
		Public Property MaschinenlesbarerCode() As String
			Get
				Return _MaschinenlesbarerCode
			End Get
			Set(ByVal value As String)
				_MaschinenlesbarerCode = value
			End Set
		End Property
	End Class
End Namespace
