' Holds one dispensary's configuration: its description, ticket-numbering rules, waiting-time and
' display options, status texts, opening hours for each weekday and links to related entities.
' Data-annotation attributes drive validation, display labels and JSON output. Opening hours are
' stored as seven pairs of TimeSpan values, and a pair with equal opening and closing times is
' treated as a day the dispensary does not open. IsOpen, PreviousClosingTime and NextClosingTime
' turn a moment into its weekday through DatePart, with Monday as day 1 and Sunday as day 7, then
' read that day's pair. IsOpen and NextClosingTime also check the BankHolidays list when it is
' present, and PreviousClosingTime relies on IsOpen to decide whether it returns anything.
Imports System.ComponentModel.DataAnnotations.Schema
Imports Newtonsoft.Json
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc


Public Class Dispensary
    ''' <summary>
    ''' Values for TicketNumberResetDuration. The converter on that property writes them to JSON as
    ''' their names, such as "Weekly", rather than as the numbers 0 to 3.
    ''' </summary>
    Public Enum ResetDuration
        Daily
        Weekly
        Monthly
        Annually
    End Enum
    Public Property [DispensaryID] As Integer

    <Required()>
    <MaxLength(100, ErrorMessage:="The field Description can be a maximum of 100 characters long.")>
    Public Property [Description] As String

    <Display(Name:="Clear user when booking-in?")>
    Public Property [ClearBookedInBy] As Boolean = True

	''' <summary>
	''' Bounded to 0 to 1440 minutes, which is at most one day; the default of 120 is two hours.
	''' </summary>
	<Range(0, 1440)>
	<Display(Name:="Duplicate check mins.")>
	Public Property [DuplicateCheckDuration] As Integer = 120
    Public Property [UseQRCodes] As Boolean = False

	<Required()>
    <TicketFormatIsValid()>
    <Display(Name:="Format of ticket number")>
	<MaxLength(50, ErrorMessage:="The field Ticket Number Format can be a maximum of 50 characters long.")>
    Public Property [TicketNumberFormat] As String
	''' <summary>
	''' StringEnumConverter serializes and reads this value by enum name instead of by its integer.
	''' </summary>
	<Required()>
	<JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
	<Display(Name:="Ticket no. reset interval")>
	Public Property [TicketNumberResetDuration] As ResetDuration = ResetDuration.Daily
	<Required()>
	<Display(Name:="Starting ticket no.")>
	Public Property [TicketNumberStart] As Integer = 1
	<Display(Name:="Ticket no.s span types?")>
	Public Property [TicketNumbersSpanTypes] As Boolean
	<Display(Name:="Minimum wait (mins)")>
	Public Property [MinimumWait] As Integer = 20
	<Display(Name:="Avg. wait based on last hour?")>
	Public Property [AvgWaitLastHourOnly] As Boolean = True
	<Display(Name:="Show res. pharmacist?")>
	Public Property [ShowResponsiblePharmacist] As Boolean = False

    ''' <summary>
    ''' AllowHtml lets MVC model binding accept markup in these status texts without request
    ''' validation rejecting it; the same applies to ContactInformation further down.
    ''' </summary>
    <AllowHtmlAttribute>
    <Display(Name:="CollectionStatusIncomplete", resourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(100, ErrorMessage:="The field Incomplete text can be a maximum of 100 characters long.")>
    Public Property [CollectionStatusIncomplete] As String = "In progress"
    <AllowHtmlAttribute>
    <Display(Name:="CollectionStatusReady", resourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(100, ErrorMessage:="The field Ready text can be a maximum of 100 characters long.")>
    Public Property [CollectionStatusReady] As String = "Ready for collection"
    <Display(Name:="CollectionStatusFlagged", resourceType:=GetType(My.Resources.DisplayResources))>
    <AllowHtmlAttribute>
    <MaxLength(100, ErrorMessage:="The field Flagged can be a maximum of 100 characters long.")>
    Public Property [CollectionStatusFlagged] As String = "Come to Counter"

	''' <summary>
	''' Every weekday, weekends included, defaults to 09:00 to 17:30. Setting a day's opening and
	''' closing times to the same value makes IsOpen and NextClosingTime treat that day as closed
	''' all day.
	''' </summary>
	<Display(Name:="MondayOpeningTime", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [MondayOpeningTime] As TimeSpan = New TimeSpan(9, 0, 0)
	<Display(Name:="MondayClosingTime", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [MondayClosingTime] As TimeSpan = New TimeSpan(17, 30, 0)

	<Display(Name:="TuesdayOpeningTime", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [TuesdayOpeningTime] As TimeSpan = New TimeSpan(9, 0, 0)
	<Display(Name:="TuesdayClosingTime", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [TuesdayClosingTime] As TimeSpan = New TimeSpan(17, 30, 0)

	<Display(Name:="WednesdayOpeningTime", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [WednesdayOpeningTime] As TimeSpan = New TimeSpan(9, 0, 0)
	<Display(Name:="WednesdayClosingTime", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [WednesdayClosingTime] As TimeSpan = New TimeSpan(17, 30, 0)

	<Display(Name:="ThursdayOpeningTime", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [ThursdayOpeningTime] As TimeSpan = New TimeSpan(9, 0, 0)
	<Display(Name:="ThursdayClosingTime", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [ThursdayClosingTime] As TimeSpan = New TimeSpan(17, 30, 0)

	<Display(Name:="FridayOpeningTime", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [FridayOpeningTime] As TimeSpan = New TimeSpan(9, 0, 0)
	<Display(Name:="FridayClosingTime", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [FridayClosingTime] As TimeSpan = New TimeSpan(17, 30, 0)

	<Display(Name:="SaturdayOpeningTime", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [SaturdayOpeningTime] As TimeSpan = New TimeSpan(9, 0, 0)
	<Display(Name:="SaturdayClosingTime", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [SaturdayClosingTime] As TimeSpan = New TimeSpan(17, 30, 0)

	<Display(Name:="SundayOpeningTime", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [SundayOpeningTime] As TimeSpan = New TimeSpan(9, 0, 0)
	<Display(Name:="SundayClosingTime", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [SundayClosingTime] As TimeSpan = New TimeSpan(17, 30, 0)

	<AllowHtmlAttribute>
	<Display(Name:="Contact", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [ContactInformation] As String = ""
	<Display(Name:="ShowOnLogin", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [ShowOnLogin] As Boolean
	<Display(Name:="EPrescribingID", resourceType:=GetType(My.Resources.DisplayResources))>
	<MaxLength(100)>
	Public Property [EPrescribingID] As String = ""
	<Display(Name:="DefaultEPrescribingUserID", resourceType:=GetType(My.Resources.DisplayResources))>
	<MaxLength(128)>
	Public Property [DefaultEPrescribingUserID] As String = ""
	<Display(Name:="DefaultEPrescribingPrescriptionTypeID", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [DefaultEPrescribingPrescriptionTypeID] As Integer?
	''' <summary>
	''' Nullable key behind the DispensaryClosingActivity navigation property, so a dispensary may
	''' have no closing activity at all.
	''' </summary>
	<Display(Name:="DispensaryClosingActivityID", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [DispensaryClosingActivityID] As Integer?
	<Display(Name:="UsingCDKeyHandovers", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [UsingCDKeyHandovers] As Boolean = False
	<Display(Name:="BalanceCheckInterval", resourceType:=GetType(My.Resources.DisplayResources))>
	Public Property [BalanceCheckInterval] As Integer = 1

	''' <summary>
	''' NotMapped keeps Entity Framework from treating this computed value as a table column.
	''' </summary>
	<NotMapped>
	Public Shadows ReadOnly Property IsOpen(Optional curDate As DateTime = Nothing) As Boolean
		Get
			' Starts as closed, so any time outside the day's range, or a day whose times are
			' equal, gives False without further assignment.
			Dim curOpen As Boolean = False
            Dim d As DateTime = curDate
			' Nothing here is DateTime's default value, so passing no date, or 0001-01-01 00:00,
			' means the current local time.
			If curDate = Nothing Then d = Now
            ' With Monday as the first day, DatePart gives 1 for Monday through 7 for Sunday. Both
            ' bounds are inclusive: with 09:00 to 17:30, a time of exactly 17:30:00 counts as open
            ' and 17:30:01 as closed.
            Select Case DatePart(DateInterval.Weekday, d, Microsoft.VisualBasic.FirstDayOfWeek.Monday)
				Case 7
					If SundayOpeningTime = SundayClosingTime Then
						curOpen = False
					ElseIf d.TimeOfDay >= SundayOpeningTime And d.TimeOfDay <= SundayClosingTime Then
						curOpen = True
					End If
				Case 1
					If MondayOpeningTime = MondayClosingTime Then
						curOpen = False
					ElseIf d.TimeOfDay >= MondayOpeningTime And d.TimeOfDay <= MondayClosingTime Then
						curOpen = True
					End If
				Case 2
					If TuesdayOpeningTime = TuesdayClosingTime Then
						curOpen = False
					ElseIf d.TimeOfDay >= TuesdayOpeningTime And d.TimeOfDay <= TuesdayClosingTime Then
						curOpen = True
					End If
				Case 3
					If WednesdayOpeningTime = WednesdayClosingTime Then
						curOpen = False
					ElseIf d.TimeOfDay >= WednesdayOpeningTime And d.TimeOfDay <= WednesdayClosingTime Then
						curOpen = True
					End If
				Case 4
					If ThursdayOpeningTime = ThursdayClosingTime Then
						curOpen = False
					ElseIf d.TimeOfDay >= ThursdayOpeningTime And d.TimeOfDay <= ThursdayClosingTime Then
						curOpen = True
					End If
				Case 5
					If FridayOpeningTime = FridayClosingTime Then
						curOpen = False
					ElseIf d.TimeOfDay >= FridayOpeningTime And d.TimeOfDay <= FridayClosingTime Then
						curOpen = True
					End If
				Case 6
					If SaturdayOpeningTime = SaturdayClosingTime Then
						curOpen = False
					ElseIf d.TimeOfDay >= SaturdayOpeningTime And d.TimeOfDay <= SaturdayClosingTime Then
						curOpen = True
					End If
			End Select
			' Bank holidays are checked only when the hours say open. A null list skips the check,
			' and any entry whose Date equals d's date closes the whole day.
			If curOpen Then
				If Not IsNothing(Me.BankHolidays) Then
					If Me.BankHolidays.Where(Function(b) b.Date = d.Date).Count > 0 Then
						curOpen = False
					End If
				End If
			End If
			Return curOpen
		End Get
	End Property
	Public Sub New()
		MyBase.New()
	End Sub
	''' <summary>
	''' Returns Nothing, which is DateTime.MinValue, while the dispensary is open. When it is
	''' closed, the result is the configured closing time on curDate's own date. Both Tuesday 19:00
	''' and Tuesday 08:00 give Tuesday 17:30, and a bank holiday or an all-day-closed day still
	''' gives that day's configured closing time.
	''' </summary>
	Public Shadows ReadOnly Property PreviousClosingTime(Optional ByVal curDate As DateTime = Nothing) As DateTime
		Get
            ' Same default-date rule as IsOpen. The adjusted curDate is the value passed to IsOpen
            ' and used for the weekday.
            If curDate = Nothing Then curDate = Now
            If Me.IsOpen(curDate) Then Return Nothing
			Select Case DatePart(DateInterval.Weekday, curDate, Microsoft.VisualBasic.FirstDayOfWeek.Monday)
				Case 7, 0
					Return curDate.Date + Me.SundayClosingTime
				Case 1
					Return curDate.Date + Me.MondayClosingTime
				Case 2
					Return curDate.Date + Me.TuesdayClosingTime
				Case 3
					Return curDate.Date + Me.WednesdayClosingTime
				Case 4
					Return curDate.Date + Me.ThursdayClosingTime
				Case 5
					Return curDate.Date + Me.FridayClosingTime
				Case 6
					Return curDate.Date + Me.SaturdayClosingTime
			End Select
			Return Nothing
		End Get
	End Property
	''' <summary>
	''' Walks forward one day at a time from curDate until it reaches a day whose closing time is
	''' not yet past and is not a bank holiday. For example, with 17:30 closings and a Monday 18:00
	''' start, Monday is past closing, so the walk advances one day. Each later day is tested from
	''' midnight, so Tuesday gives its 17:30 closing.
	''' </summary>
	Public Shadows ReadOnly Property NextClosingTime(Optional ByVal curDate As DateTime = Nothing) As DateTime
		Get
			If curDate = Nothing Then curDate = Now
			Dim d? As DateTime = Nothing
			' DayOfWeek is computed only once and is then advanced by hand alongside curDate, so
			' the two must stay in step. Each skipping branch sets the next day's number and moves
			' curDate to the next midnight.
			Dim DayOfWeek As Integer = DatePart(DateInterval.Weekday, curDate, Microsoft.VisualBasic.FirstDayOfWeek.Monday)
			' The loop finishes only when it reaches a day whose opening and closing times differ
			' and whose closing date is not in BankHolidays.
			Do
				Select Case DayOfWeek
					Case 7, 0
						If Me.SundayOpeningTime = Me.SundayClosingTime Then
							DayOfWeek = 1
							' Moving to midnight through curDate.Date means the next day's
							' closing-time test starts from 00:00, so that day's own closing time
							' is chosen.
							curDate = DateAdd(DateInterval.Day, 1, curDate.Date)
							Continue Do
						Else
							' The <= test makes a start at exactly the closing time return that
							' same closing time, for example Sunday 17:30 returns Sunday 17:30.
							If curDate.TimeOfDay <= Me.SundayClosingTime Then
								d = curDate.Date + Me.SundayClosingTime
							Else
								DayOfWeek = 1
								curDate = DateAdd(DateInterval.Day, 1, curDate.Date)
								Continue Do
							End If
						End If
					Case 1
						If Me.MondayOpeningTime = Me.MondayClosingTime Then
							DayOfWeek = 2
							curDate = DateAdd(DateInterval.Day, 1, curDate.Date)
							Continue Do
						Else
							If curDate.TimeOfDay <= Me.MondayClosingTime Then
								d = curDate.Date + Me.MondayClosingTime
							Else
								DayOfWeek = 2
								curDate = DateAdd(DateInterval.Day, 1, curDate.Date)
								Continue Do
							End If
						End If
					Case 2
						If Me.TuesdayOpeningTime = Me.TuesdayClosingTime Then
							DayOfWeek = 3
							curDate = DateAdd(DateInterval.Day, 1, curDate.Date)
							Continue Do
						Else
							If curDate.TimeOfDay <= Me.TuesdayClosingTime Then
								d = curDate.Date + Me.TuesdayClosingTime
							Else
								DayOfWeek = 3
								curDate = DateAdd(DateInterval.Day, 1, curDate.Date)
								Continue Do
							End If
						End If
					Case 3
						If Me.WednesdayOpeningTime = Me.WednesdayClosingTime Then
							DayOfWeek = 4
							curDate = DateAdd(DateInterval.Day, 1, curDate.Date)
							Continue Do
						Else
							If curDate.TimeOfDay <= Me.WednesdayClosingTime Then
								d = curDate.Date + Me.WednesdayClosingTime
							Else
								DayOfWeek = 4
								curDate = DateAdd(DateInterval.Day, 1, curDate.Date)
								Continue Do
							End If
						End If
					Case 4
						If Me.ThursdayOpeningTime = Me.ThursdayClosingTime Then
							DayOfWeek = 5
							curDate = DateAdd(DateInterval.Day, 1, curDate.Date)
							Continue Do
						Else
							If curDate.TimeOfDay <= Me.ThursdayClosingTime Then
								d = curDate.Date + Me.ThursdayClosingTime
							Else
								DayOfWeek = 5
								curDate = DateAdd(DateInterval.Day, 1, curDate.Date)
								Continue Do
							End If
						End If
					Case 5
						If Me.FridayOpeningTime = Me.FridayClosingTime Then
							DayOfWeek = 6
							curDate = DateAdd(DateInterval.Day, 1, curDate.Date)
							Continue Do
						Else
							If curDate.TimeOfDay <= Me.FridayClosingTime Then
								d = curDate.Date + Me.FridayClosingTime
							Else
								DayOfWeek = 6
								curDate = DateAdd(DateInterval.Day, 1, curDate.Date)
								Continue Do
							End If
						End If
					Case 6
						If Me.SaturdayOpeningTime = Me.SaturdayClosingTime Then
							DayOfWeek = 7
							curDate = DateAdd(DateInterval.Day, 1, curDate.Date)
							Continue Do
						Else
							If curDate.TimeOfDay <= Me.SaturdayClosingTime Then
								d = curDate.Date + Me.SaturdayClosingTime
							Else
								DayOfWeek = 7
								curDate = DateAdd(DateInterval.Day, 1, curDate.Date)
								Continue Do
							End If
						End If
				End Select
				' A closing found on a bank holiday is discarded by moving to the next day. d
				' keeps the holiday value until a later day overwrites it, and each pass checks
				' the new d again.
				If d.HasValue Then
					'Need to check if closing day is bank holiday.
					If Not IsNothing(Me.BankHolidays) AndAlso Me.BankHolidays.Where(Function(b) b.Date = d.Value.Date).Count > 0 Then
						' Wraps Sunday to Monday, so a Sunday holiday (7) continues the walk with
						' DayOfWeek 1 and the following date.
						DayOfWeek = CInt(IIf(DayOfWeek + 1 > 7, 1, DayOfWeek + 1))
						curDate = DateAdd(DateInterval.Day, 1, curDate.Date)
						Continue Do
					End If
				Else
					d = Now
				End If
				Exit Do
			Loop
			Return d
		End Get
	End Property

	<NotMapped>
	Public Shadows ReadOnly Property NextOpeningTime(Optional ByVal curDate As DateTime = Nothing) As DateTime
		Get
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Ties this navigation property to the nullable DispensaryClosingActivityID, which makes the
	''' relationship optional.
	''' </summary>
	<ForeignKey("DispensaryClosingActivityID")>
	Public Overridable Property DispensaryClosingActivity As Activity
	''' <summary>
	''' Overridable navigation properties let Entity Framework create proxy subclasses that can load
	''' related rows lazily.
	''' </summary>
	Public Overridable Property DispensaryPrinters As List(Of DispensaryPrinter)
	Public Overridable Property PrescriptionTypes As List(Of PrescriptionType)
	''' <summary>
	''' JsonIgnore leaves this collection, and DefaultEPrescribingUser below, out of serialized
	''' JSON.
	''' </summary>
	<JsonIgnore()>
	Public Overridable Property UserDispensaries As List(Of UserDispensary)
	Public Overridable Property Wards As List(Of WardDispensary)
	<JsonIgnore()>
	Public Overridable Property DefaultEPrescribingUser As PTSUser
	Public Overridable Property Drugs As List(Of DispensaryDrug)

	''' <summary>
	''' Read by IsOpen and NextClosingTime, which treat a null list as having no holidays and
	''' compare each entry's Date with the date part only.
	''' </summary>
	Public Overridable Property BankHolidays As List(Of DispensaryBankHoliday)
    Public Overridable Property WardStockList As List(Of WardStockItem)

End Class
