' Removes or checks characters that are not allowed in file names, optionally letting the asterisk
' through. GetValidFileName removes a fixed regex set of characters. IsValidFileName instead tests
' against Path.GetInvalidFileNameChars, which the platform defines, so the two sets are separate.
' FileNameValidation wraps the check in a ValidationResult.
Imports MIVETIA.MaxxClient
Imports System.ComponentModel.DataAnnotations
Imports System.IO
Imports System.Text.RegularExpressions
Imports MIVETIA.DataAnnotations

Namespace Global.MIVETIA
	''' <summary>
	'''  Die zulässigen Zeichen sind determiniert übers Property InvalidFileNameChars
	'''  Zu diesen enthaltenen Zeichen kommt noch der Stern gemäß Windows Konventionen.
	''' </summary>
	Public NotInheritable Class FileNameHelper
		''' <summary>
		''' Inside the character class, the doubled quote is one quote character, giving backslash,
		''' slash, colon, question mark, angle brackets, pipe, quote and asterisk.
		''' </summary>
		Private Const InvalidFileNameCharactersPatternWithAsterisk = "[\\/:?<>|""*]"
		Private Const InvalidFileNameCharactersPatternWithoutAsterisk = "[\\/:?<>|""]"

		Private Sub New()
		End Sub

		Public Shared Function GetValidFileName(ByVal value As String) As String
			Return GetValidFileName(value, False)
		End Function

		Public Shared Function GetValidFileName(ByVal value As String, ByVal allowAsterisk As Boolean) As String
			' Null or empty input is returned unchanged.
			If String.IsNullOrEmpty(value) Then
				Return value
			End If
			If allowAsterisk Then
				' For example, "a*b?.txt" becomes "a*b.txt" here, and "ab.txt" when allowAsterisk
				' is False.
				Return Regex.Replace(value, InvalidFileNameCharactersPatternWithoutAsterisk, "")
			Else
				Return Regex.Replace(value, InvalidFileNameCharactersPatternWithAsterisk, "")
			End If
		End Function

		Public Shared Function IsValidFileName(ByVal value As String, ByVal allowAsterisk As Boolean) As Boolean
			Dim invalidCharsInFileName = String.Empty
			Dim invalidFileNameChars = Path.GetInvalidFileNameChars()
			For Each c In invalidFileNameChars
				If Not (allowAsterisk AndAlso Char.ToString(c).Equals("*")) Then
					' InStr is one-based and returns 0 for Nothing or an empty value, so such a
					' value counts as valid.
					If InStr(value, c) > 0 Then
						Return False
					End If
				End If
			Next
			Return True
		End Function

		Public Shared Function FileNameValidation(ByVal value As String, ByVal allowAsterisk As Boolean, ByVal name As String) As ValidationResult
			If Not IsValidFileName(value, allowAsterisk) Then
				Return New InvalidValidationResult(name)
			Else
				Return ValidationResult.Success
			End If
		End Function
	End Class
End Namespace
