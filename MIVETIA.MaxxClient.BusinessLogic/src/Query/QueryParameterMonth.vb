' Holds a month-range query filter made of a year choice plus a from and a to month. The month
' list starts at a configurable first month, so a year can begin mid-calendar. Initialize fills
' the month and year choices and stores the current month, current year and first month; defaults
' depend on these values. The property setters fill each other with defaults. The shared
' validation methods, bound through CustomValidation attributes, check the required combinations
' for each parameter type and that the combined start is not after the end.
Imports System.Collections.ObjectModel
Imports System.ComponentModel.DataAnnotations

Namespace Query
Public Class QueryParameterMonth
	Inherits ObjectBase

#Region "Constructors"

	''' <summary>
	''' Rejects None, so the type that selects titles, defaults and validation rules is set here and
	''' cannot change later.
	''' </summary>
	Friend Sub New(parameterType As MonthParameterType)
		MyBase.New()
		If parameterType = MonthParameterType.None Then
			Throw New ArgumentException("Parameter type 'MonthParameterType.None' ist not allowed.")
		Else
			_ParameterType = parameterType
		End If
	End Sub

#End Region

#Region "Public Methods"

	''' <summary>
	''' Does nothing unless years and all three months are given, which leaves earlier choices and
	''' stored values untouched. Example: firstMonth 4 yields the month choices 4 to 12 followed by
	''' 1 to 3, while firstMonth 1 yields 1 to 12.
	''' </summary>
	Friend Sub Initialize(years As IEnumerable(Of Integer), firstMonth As Integer?, currentMonth As Integer?, currentYear As Integer?)

		If years IsNot Nothing AndAlso firstMonth.HasValue AndAlso currentMonth.HasValue AndAlso currentYear.HasValue Then
			Me._currentMonth = currentMonth.Value
			Me._currentYear = currentYear.Value
			Me._firstMonth = firstMonth.Value
			Me.YearChoiceItemsList.Clear()
			' Each year item carries firstMonth, which YearMonthFrom and YearMonthTo use to move
			' months before it into the next calendar year.
			Me.YearChoiceItemsList.AddRange(years.Select(Function(y) New YearChoiceItem(y, firstMonth.Value)))

			Me.MonthChoiceItemsList.Clear()
			If firstMonth.Value > 1 Then
				For i = firstMonth.Value To 12
					Me.MonthChoiceItemsList.Add(i)
				Next
				For i = 1 To firstMonth.Value - 1
					Me.MonthChoiceItemsList.Add(i)
				Next
			Else
				For i = 1 To 12
					MonthChoiceItemsList.Add(i)
				Next
			End If
		End If

	End Sub

#End Region

#Region "Properties"

	Private ReadOnly Property ParameterType As MonthParameterType
		Get
			Return _ParameterType
		End Get
	End Property
	Private ReadOnly _ParameterType As MonthParameterType

	<CustomValidation(GetType(QueryParameterMonth), "MonthFromValidation")>
	Public Property MonthFrom As Integer?
		Get
			Return Me._monthFrom
		End Get
		Set(value As Integer?)
			' Runs only when the value changed. It fills Year from the current date if Year is
			' empty, then notifies MonthTo and Year, because their validation reads this value.
			If Me.SetProperty(Me._monthFrom, value, NameOf(MonthFrom)) Then
				If value.HasValue Then
					Me.SetDefaultValueYear()
				End If
				Me.OnPropertyChanged(NameOf(MonthTo))
				Me.OnPropertyChanged(NameOf(Year))
			End If
		End Set
	End Property
	Dim _monthFrom As Integer? = Nothing

	<CustomValidation(GetType(QueryParameterMonth), "MonthToValidation")>
	Public Property MonthTo As Integer?
		Get
			Return Me._monthTo
		End Get
		Set(value As Integer?)
			If Me.SetProperty(Me._monthTo, value, NameOf(MonthTo)) Then
				If value.HasValue Then
					Me.SetDefaultValueYear()
				End If
				Me.OnPropertyChanged(NameOf(MonthFrom))
				Me.OnPropertyChanged(NameOf(Year))
			End If
		End Set
	End Property
	Dim _monthTo As Integer? = Nothing

	<CustomValidation(GetType(QueryParameterMonth), "YearValidation")>
	Public Property Year As YearChoiceItem
		Get
			Return Me._year
		End Get
		Set(value As YearChoiceItem)
			' A non-empty year may fill missing months with the current month, which happens for
			' Gebucht only.
			If Me.SetProperty(Me._year, value, NameOf(Year)) Then
				If value IsNot Nothing Then
					Me.SetDefaultValueMonth()
				End If
				Me.OnPropertyChanged(NameOf(MonthFrom))
				Me.OnPropertyChanged(NameOf(MonthTo))
			End If
		End Set
	End Property
	Dim _year As YearChoiceItem = Nothing

	Public ReadOnly Property MonthChoiceItems As ReadOnlyCollection(Of Integer)
		Get
			Return _MonthChoiceItems
		End Get
	End Property
	Private ReadOnly MonthChoiceItemsList As New List(Of Integer)
	''' <summary>
	''' Read-only view over MonthChoiceItemsList, so the Clear and Add calls in Initialize show
	''' through without replacing the exposed collection.
	''' </summary>
	Private ReadOnly _MonthChoiceItems As New ReadOnlyCollection(Of Integer)(MonthChoiceItemsList)

	Public ReadOnly Property YearChoiceItems As ReadOnlyCollection(Of YearChoiceItem)
		Get
			Return _YearChoiceItems
		End Get
	End Property
	Private ReadOnly YearChoiceItemsList As New List(Of YearChoiceItem)
	Private ReadOnly _YearChoiceItems As New ReadOnlyCollection(Of YearChoiceItem)(YearChoiceItemsList)

	''' <summary>
	''' Set together by Initialize; SetDefaultValueYear relies on _firstMonth having a value
	''' whenever _currentMonth has one.
	''' </summary>
	Private _firstMonth As Integer? = Nothing
	Private _currentMonth As Integer? = Nothing
	Private _currentYear As Integer? = Nothing

	Public ReadOnly Property TitleMonth As String
		Get
			Select Case Me.ParameterType
				Case MonthParameterType.Gebucht
					Return "Gebucht in Monat"
				Case MonthParameterType.RWAnzeigenIn
					Return "Anzeigen in Monat"
				Case Else
					Return "Monat"
			End Select
		End Get
	End Property

	Public ReadOnly Property TitleYear As String
		Get
			Select Case Me.ParameterType
				Case MonthParameterType.Gebucht
					Return "Gebucht in Jahr"
				Case MonthParameterType.RWAnzeigenIn
					Return "Anzeigen in Jahr"
				Case Else
					Return "Jahr"
			End Select
		End Get
	End Property

	''' <summary>
	''' Joins year and month into a sortable year-then-two-digit-month integer; months before
	''' Year.FirstMonth belong to the following calendar year. Example: Year.Year Y, FirstMonth 4
	''' and MonthFrom 2 give the digits of Y+1 followed by 02. Returns 0 when the month or the year
	''' is missing.
	''' </summary>
	Friend ReadOnly Property YearMonthFrom As Integer
		Get
			If Me.MonthFrom.HasValue AndAlso Me.Year IsNot Nothing Then
				Dim xYear = Me.Year.Year
				If Me.Year.FirstMonth > 1 Then
					If Me.MonthFrom.Value < Me.Year.FirstMonth Then
						xYear = Me.Year.Year + 1
					End If
				End If
				Return Integer.Parse(String.Format("{0}{1:00}", xYear, Me.MonthFrom.Value))
			Else
				Return Nothing
			End If
		End Get
	End Property

	''' <summary>
	''' Same derivation as YearMonthFrom, applied to MonthTo, so both values compare on one
	''' timeline.
	''' </summary>
	Friend ReadOnly Property YearMonthTo As Integer
		Get
			If Me.MonthTo.HasValue AndAlso Me.Year IsNot Nothing Then
				Dim xYear = Me.Year.Year
				If Me.Year.FirstMonth > 1 Then
					If Me.MonthTo.Value < Me.Year.FirstMonth Then
						xYear = Me.Year.Year + 1
					End If
				End If
				Return Integer.Parse(String.Format("{0}{1:00}", xYear, Me.MonthTo.Value))
			Else
				Return Nothing
			End If
		End Get
	End Property

#End Region

#Region "Methods"

	Private Sub SetDefaultValueMonth()
		' Defaults apply only to Gebucht and only after Initialize has stored the current date;
		' months already chosen are kept.
		If Me.ParameterType = MonthParameterType.Gebucht AndAlso Me._currentMonth.HasValue AndAlso Me._currentYear.HasValue Then
			If Not Me.MonthFrom.HasValue Then
				Me.MonthFrom = Me._currentMonth.Value
			End If
			If Not Me.MonthTo.HasValue Then
				Me.MonthTo = Me._currentMonth.Value
			End If
		End If
	End Sub

	Private Sub SetDefaultValueYear()
		' Picks the year item that contains the current month. Example: with firstMonth 4 and
		' current month 2, the item for the previous calendar year is chosen. SingleOrDefault
		' leaves Year empty if no item matches and throws if the years contain duplicates.
		If Me.Year Is Nothing AndAlso Me._currentMonth.HasValue AndAlso Me._currentYear.HasValue Then
			If Me._firstMonth.Value > 1 Then
				If Me._currentMonth.Value < Me._firstMonth.Value Then
					Me.Year = Me.YearChoiceItemsList.Where(Function(j) j.Year = Me._currentYear.Value - 1).SingleOrDefault
				Else
					Me.Year = Me.YearChoiceItemsList.Where(Function(j) j.Year = Me._currentYear.Value).SingleOrDefault
				End If
			Else
				Me.Year = Me.YearChoiceItemsList.Where(Function(j) j.Year = Me._currentYear.Value).SingleOrDefault
			End If
		End If
	End Sub

	Public Shared Function MonthFromValidation(value As Integer?, context As ValidationContext) As ValidationResult
		Return MonthFromToValidation(value, context, True, False)
	End Function

	Public Shared Function MonthToValidation(value As Integer?, context As ValidationContext) As ValidationResult
		Return MonthFromToValidation(value, context, False, True)
	End Function

	''' <summary>
	''' value is the property being validated, and the flags tell whether it is MonthFrom or
	''' MonthTo.
	''' </summary>
	Private Shared Function MonthFromToValidation(value As Integer?, context As ValidationContext, validateMonthFrom As Boolean, validateMonthTo As Boolean) As ValidationResult
		Dim instance = DirectCast(context.ObjectInstance, QueryParameterMonth)
		If instance.ParameterType = MonthParameterType.Gebucht Then
			If instance.Year IsNot Nothing AndAlso Not value.HasValue Then
				Return New ValidationResult("'Gebucht in Monat von/bis' ist ein Pflichtfeld, wenn 'Gebucht in Jahr' ausgewählt ist.")
			End If
			If validateMonthFrom AndAlso instance.MonthTo.HasValue AndAlso Not value.HasValue Then
				Return New ValidationResult("'Gebucht in Monat von' ist ein Pflichtfeld, wenn 'Gebucht in Monat bis' ausgewählt ist.")
			End If
			If validateMonthTo AndAlso instance.MonthFrom.HasValue And Not value.HasValue Then
				Return New ValidationResult("'Gebucht in Monat bis' ist ein Pflichtfeld, wenn 'Gebucht in Monat von' ausgewählt ist.")
			End If
		ElseIf instance.ParameterType = MonthParameterType.RWAnzeigenIn AndAlso instance.Year IsNot Nothing Then
			' RWAnzeigenIn with a year needs at least one month; a single month on its own is
			' accepted.
			If (Not instance.MonthFrom.HasValue And Not instance.MonthTo.HasValue) Then
				If validateMonthFrom Then
					Return New ValidationResult("'Anzeigen in Monat von' ist ein Pflichtfeld, wenn 'Anzeigen in Jahr' ausgewählt ist.")
				End If
				If validateMonthTo Then
					Return New ValidationResult("'Anzeigen in Monat bis' ist ein Pflichtfeld, wenn 'Anzeigen in Jahr' ausgewählt ist.")
				End If
			End If
		End If
		' For every type, a start after the end is invalid. Example: with FirstMonth 4, MonthFrom
		' 2 and MonthTo 11, the start is Y+1 with month 02 and the end is Y with month 11, so the
		' range is rejected.
		If instance.MonthFrom.HasValue AndAlso instance.MonthTo.HasValue AndAlso instance.Year IsNot Nothing AndAlso instance.YearMonthFrom > instance.YearMonthTo Then
			Return New ValidationResult("Zeitraum ungültig.")
		End If
		Return ValidationResult.Success
	End Function

	Public Shared Function YearValidation(value As YearChoiceItem, context As ValidationContext) As ValidationResult
		Dim instance = DirectCast(context.ObjectInstance, QueryParameterMonth)
		' Stays Nothing for other types, which String.Format renders as empty text.
		Dim title As String = Nothing
		Select Case instance.ParameterType
			Case MonthParameterType.Gebucht
				title = "Gebucht in"
			Case MonthParameterType.RWAnzeigenIn
				title = "Anzeigen in"
		End Select
		' The year becomes required as soon as either month is set.
		If (instance.MonthFrom.HasValue Or instance.MonthTo.HasValue) AndAlso value Is Nothing Then
			Return New ValidationResult(String.Format("'{0} Jahr' ist ein Pflichtfeld, wenn '{1} Monat von/bis' ausgewählt ist.", title, title))
		Else
			Return ValidationResult.Success
		End If
	End Function

#End Region

#Region "Enumerator"

	Friend Enum MonthParameterType
		None = 0
		Gebucht
		RWAnzeigenIn
	End Enum

#End Region

End Class
End Namespace
