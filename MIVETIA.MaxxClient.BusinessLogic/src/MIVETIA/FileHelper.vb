' Asynchronous helpers that read or write a whole file; the class can be neither instantiated nor
' inherited. Each method opens its own FileStream and disposes it in Finally, even when an await
' throws.
Imports MIVETIA.MaxxClient
Imports System.IO
Imports System.Threading.Tasks

Namespace Global.MIVETIA
	Public NotInheritable Class FileHelper

		Private Sub New()
		End Sub

	''' <summary>
	''' Liest die gesamten Binärdaten eines Datei in ein array ein.
	''' </summary>
	Public Shared Async Function ReadAllBytesAsync(ByVal path As String) As Task(Of Byte())
		Dim fileStream As FileStream = Nothing
		fileStream = File.Open(path, FileMode.Open, FileAccess.Read, FileShare.Read)
		Try
			' The size comes from Length converted to Integer, so a file longer than
			' Integer.MaxValue bytes throws an OverflowException. An empty file gives a
			' zero-length array and skips the loop.
			Dim buffer = New Byte(CType(fileStream.Length, Integer) - 1) {}
			Dim offset As Integer = 0
			While offset < buffer.Length
				Dim bytesRead As Integer = Await fileStream.ReadAsync(buffer, offset, buffer.Length - offset)
				' ReadAsync returns 0 at end of stream; if that happens early, the rest of the
				' buffer stays zero.
				If bytesRead = 0 Then Exit While
				offset += bytesRead
			End While
			Return buffer
		Finally
			If fileStream IsNot Nothing Then
				fileStream.Dispose()
			End If
		End Try
	End Function

	''' <summary>
	''' Schreibt ein Byte-array in eine Datei
	''' </summary>
	Public Shared Async Function WriteAllBytesAsync(ByVal path As String, ByVal bytes As Byte()) As Task
		Dim fileStream As FileStream = Nothing
		' FileMode.Create replaces an existing file's contents or creates a new file.
		fileStream = File.Open(path, FileMode.Create, FileAccess.Write, FileShare.Write)
		Try
			Await fileStream.WriteAsync(bytes, 0, bytes.Count)
		Finally
			If fileStream IsNot Nothing Then
				fileStream.Dispose()
			End If
		End Try
	End Function


	End Class
End Namespace
