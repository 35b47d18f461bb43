Imports System.Runtime.InteropServices

Namespace POS.Touch.LogOnKey

	<ComVisible(True)>
	<Guid("DEB3FB8E-EFB9-4DC2-9F6B-7AF6153F82ED")>
	<ClassInterface(ClassInterfaceType.AutoDual)>
	Public Class StateChangedEventArgs
		Inherits EventArgs

		Private _IsEmpty As Boolean = False
		Private _KeyCode As String = Nothing
		Private Shared _Empty As StateChangedEventArgs = New StateChangedEventArgs

		''' <summary>
		''' Only the shared Empty instance uses this constructor, so IsEmpty is True and KeyCode
		''' stays Nothing.
		''' </summary>
		Friend Sub New()
			Me._IsEmpty = True
		End Sub

		Friend Sub New(KeyCode As String)
			Me._KeyCode = KeyCode
		End Sub

		Public ReadOnly Property IsEmpty As Boolean
			Get
				Return _IsEmpty
			End Get
		End Property

		Public ReadOnly Property KeyCode As String
			Get
				Return _KeyCode
			End Get
		End Property

		<ComVisible(False)>
		Public Shared ReadOnly Property Empty As StateChangedEventArgs
			Get
				Return _Empty
			End Get
		End Property

	End Class

End Namespace
