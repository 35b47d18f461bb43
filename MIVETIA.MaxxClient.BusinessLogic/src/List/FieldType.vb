Namespace List
	''' <summary>
	''' None is the zero default. Boolean and Integer are bracketed because they are Visual Basic
	''' keywords.
	''' </summary>
	Public Enum FieldType
		None
		''' <summary>
		''' Einzeiliger Text
		''' </summary>
		Text
		''' <summary>
		''' Mehrzeiliger Text
		''' </summary>
		TextMultipleLines
		[Boolean]
		DateTime
		Guid
		''' <summary>
		''' Number with 2 decimals
		''' </summary>
		Number
		[Integer]
		''' <summary>
		''' Lookup-Listen-Eintrag
		''' </summary>
		Reference
		''' <summary>
		''' Multi-Lookup-Listen-Eintrag
		''' </summary>
		ReferenceMulti
		Choice
		PeopleAndGroups
		''' <summary>
		''' Currency, always without decimals
		''' </summary>
		Currency
	End Enum
End Namespace
