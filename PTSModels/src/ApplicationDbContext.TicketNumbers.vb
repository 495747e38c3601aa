' Part of the Entity Framework identity context that exposes the prescription-type tables,
' flattens prescriptions into SimplePrescriptionAPI rows, issues ticket numbers and flags likely
' duplicate prescriptions. Ticket numbering reads the highest ticket already issued since the
' start of the dispensary's reset period and adds one. Duplicate checking looks back a number of
' minutes set on the dispensary. GetNextTicketNumber changes the shared context by silencing
' Database.Log and raising CommandTimeout, and both settings stay in force for later queries on
' the same context instance.
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity.ModelConfiguration.Conventions

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Backing fields for the four DbSet properties at the end of the class; they hold only what
    ''' the setters store.
    ''' </summary>
    Private _PrescriptionTypes As DbSet(Of PrescriptionType)
    Private _PrescriptionTypeScanningSequences As DbSet(Of PrescriptionTypeScanningSequence)
    Private _PrescriptionTypeNotes As DbSet(Of PrescriptionTypeNote)
    Private _PrescriptionTypeRolePermissions As DbSet(Of PrescriptionTypeRolePermission)

    ''' <summary>
    ''' Appends one row per prescription to simplePrescriptionList and tags each row with
    ''' groupDescription. A prescription whose mapping throws (for example through a null navigation
    ''' property) is skipped and the rest are still processed.
    ''' </summary>
    Private Sub AddSimplePrescriptionsFromList(prescriptionList As List(Of Prescription), ByRef simplePrescriptionList As List(Of SimplePrescriptionAPI), groupDescription As String)
        For Each p In prescriptionList
            Try
                Dim lastActivity = ""
                Dim newpresc As New SimplePrescriptionAPI With {.Cancelled = p.Cancelled, .Collected = p.Collected, .Completed = p.Completed, .Delivered = p.Delivered,
                    .DispensaryId = p.DispensaryId, .DispensaryDescription = p.Dispensary.Description, .GroupingProperty = groupDescription, .LastActivity = "",
                    .PatientDescription = "", .PercentageOfTarget = p.PercentageOfTarget, .PrescriptionId = p.PrescriptionID, .RAGStatus = p.RAGStatus,
                    .Requested = p.Requested, .Started = p.Started, .TypeDescription = p.PrescriptionType.Description, .WardId = p.CurrentWardId, .WardDescription = p.CurrentWard.Description,
                   .RequiresCollection = p.PrescriptionType.RecordCollection, .RequiresDelivery = p.PrescriptionType.RecordDelivery, .Status = p.Status, .NoteIcons = GetPrescriptionIcons(p),
                    .TargetCompletionTime = p.TargetCompletionTime
                }
                ' With no delivery target, the completion target is used, so the delivery target
                ' is always set.
                newpresc.TargetDeliveryTime = If(p.TargetDeliveryTime, p.TargetCompletionTime)
                ' A missing ticket number and a ticket number of 0 both show as an empty string.
                newpresc.TicketNumber = IIf(p.TicketNumber.GetValueOrDefault = 0, "", p.TicketNumber)

                With newpresc
                    ' If Patients is Nothing, PatientDescription stays "" and NoOfItems keeps its
                    ' default.
                    If Not p.Patients Is Nothing Then
                        If p.Patients.Count > 1 Then
                            ' Each patient shows as "Name (ID)". NationalID is preferred, LocalID
                            ' is the fallback, and the brackets are empty if both are missing.
                            ' Entries are joined with commas and item counts are summed across
                            ' patients.
                            .PatientDescription = String.Join(",", p.Patients.Select(Function(a) a.FullName & " (" & IIf(a.NationalID Is Nothing, IIf(a.LocalID Is Nothing, "", a.LocalID), a.NationalID) & ")"))
                            .NoOfItems = p.Patients.Select(Function(a) a.NoOfItems).Sum
                        ElseIf p.Patients.Count = 0 Then
                            .PatientDescription = "No Patient"
                            .NoOfItems = 0
                        Else
                            .PatientDescription = p.Patients.FirstOrDefault.FullName & " (" & IIf(p.Patients.FirstOrDefault.NationalID Is Nothing, IIf(p.Patients.FirstOrDefault.LocalID Is Nothing, "", p.Patients.FirstOrDefault.LocalID), p.Patients.FirstOrDefault.NationalID) & ")"
                            ' A single patient supplies NoOfItemsDispensed, while the
                            ' multi-patient branch sums NoOfItems.
                            .NoOfItems = p.Patients.FirstOrDefault.NoOfItemsDispensed
                        End If
                    End If
                    If Not p.Events Is Nothing AndAlso p.Events.Count > 0 Then
                        ' Only the last event counts. Its activity description gets a "waiting
                        ' for" prefix when IsWaiting is set, then the start time is added in
                        ' dd/MM/yyyy HH:mm form.
                        lastActivity = IIf(p.Events.Last.IsWaiting, My.Resources.DisplayResources.WaitingFor & " ", "") & p.Events.Last.Activity.Description
                        lastActivity = lastActivity & " " & My.Resources.DisplayResources.RecordedAt & " " & p.Events.Last.Started.ToString("dd/MM/yyyy HH:mm")
                        .LastActivity = lastActivity
                    End If
                    simplePrescriptionList.Add(newpresc)
                End With
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns 0 for types that print no tickets. Otherwise it returns the next number in the
    ''' current reset period, either shared across all ticket-printing types of the dispensary or
    ''' counted per type.
    ''' </summary>
    Public Function GetNextTicketNumber(Dispensary As Dispensary, PrescriptionType As PrescriptionType) As Integer
        ' Replaces any SQL logger with a no-op, so this context logs nothing from here on.
        Database.Log = Sub(s As String)
                       End Sub
        If PrescriptionType.PrintTickets = TicketStatus.NoPrint Then
            Return 0
        Else
            Dim nextTicketNumber As Integer = 0
            Dim periodStart As Date
            ' Finds the start of the current numbering period. If no case matches, periodStart
            ' keeps its default of 1 January year 1, so every earlier prescription counts.
            Select Case Dispensary.TicketNumberResetDuration
                Case Dispensary.ResetDuration.Annually
                    periodStart = New Date(Today.Year, 1, 1)
                Case Dispensary.ResetDuration.Daily
                    periodStart = Date.Now.Date
                Case Dispensary.ResetDuration.Monthly
                    periodStart = New Date(Today.Year, Today.Month, 1)
                Case Dispensary.ResetDuration.Weekly
                    ' Weeks start on Monday. On Wednesday (DayOfWeek 3) the offset is -(3-1) = -2,
                    ' which gives Monday. Sunday (0) would give +1, so it is handled separately
                    ' with -6.
                    If Date.Today.DayOfWeek = DayOfWeek.Sunday Then
                        periodStart = Today.AddDays(-6)
                    Else
                        periodStart = Today.AddDays(0 - (Date.Today.DayOfWeek - 1))
                    End If

            End Select
            Try
                Database.CommandTimeout = 120  'Extend timeout to 2 minutes for this task
                ' Parameters are typed as SQL Date, so only the calendar day of periodStart
                ' reaches the query.
                Dim periodParameter As New SqlClient.SqlParameter("@startDate", SqlDbType.Date)
                periodParameter.Value = periodStart
                Dim dispParameter As New SqlClient.SqlParameter("@dispensaryID", SqlDbType.Int)
                dispParameter.Value = Dispensary.DispensaryID
                Dim typeParameter As New SqlClient.SqlParameter("@prescriptiontypeID", SqlDbType.Int)
                typeParameter.Value = PrescriptionType.PrescriptionTypeID
                ' Spanning types takes the maximum across every ticket-printing type in the
                ' dispensary, so all types draw from one sequence. Otherwise the maximum is
                ' limited to the given type.
                If Dispensary.TicketNumbersSpanTypes Then
                    ' COALESCE turns an empty result set into 0, which the code below treats as a
                    ' new period.
                    nextTicketNumber = Database.SqlQuery(Of Integer)("SELECT COALESCE(MAX(ticketnumber), 0) 
                                            FROM Prescriptions 
                                            INNER JOIN PrescriptionTypes ON Prescriptions.PrescriptionTypeID = PrescriptionTypes.PrescriptionTypeID 
                                            WHERE requested > @startDate and DispensaryID = @dispensaryID 
                                            AND PrescriptionTypes.PrintTickets > 0", periodParameter, dispParameter).FirstOrDefault
                Else
                    nextTicketNumber = Database.SqlQuery(Of Integer)("SELECT COALESCE(MAX(ticketnumber), 0) 
                                            FROM Prescriptions 
                                            INNER JOIN PrescriptionTypes ON Prescriptions.PrescriptionTypeID = PrescriptionTypes.PrescriptionTypeID 
                                            WHERE requested > @startDate and DispensaryID = @dispensaryID 
                                            AND Prescriptions.PrescriptionTypeID = @prescriptiontypeID
                                            AND PrescriptionTypes.PrintTickets > 0", periodParameter, dispParameter, typeParameter).FirstOrDefault
                End If
            Catch ex As Exception
                ' Any exception is passed on to the caller.
                Throw
            End Try

            ' A result of 0 means there were no tickets in the period, so numbering restarts at
            ' TicketNumberStart. Otherwise the maximum plus one is
            ' issued, so a maximum of 41 gives 42.
            If nextTicketNumber = 0 Then
                nextTicketNumber = Dispensary.TicketNumberStart
            Else
                nextTicketNumber = nextTicketNumber + 1
            End If

            Return nextTicketNumber
        End If


    End Function

	''' <summary>
	''' Classifies a new prescription for a patient against prescriptions for that patient ID
	''' requested within the dispensary's DuplicateCheckDuration minutes.
	''' </summary>
	Public Function GetPotentialDuplicate(patientId As String, patientIdType As Integer, dispensaryId As Integer, prescriptionTypeId As Integer) As PatientViewModel.Duplicates
		' An unknown dispensary yields 0 here, which switches the check off.
		Dim durationMinutes = Dispensaries.Where(Function(d) d.DispensaryID = dispensaryId).Select(Function(d) d.DuplicateCheckDuration).FirstOrDefault
		If durationMinutes > 0 Then
			Dim duplicates As New List(Of Prescription)
			Try
				' With a 30-minute duration at 14:00, prescriptions requested from 13:30 onward
				' are compared.
				Dim startTime = DateAdd(DateInterval.Minute, 0 - durationMinutes, Date.Now)
				' LocalID is matched only for that type. Every other type value is compared
				' against NationalID.
				If patientIdType = PatientViewModel.Types.LocalID Then
					' AsNoTracking keeps these read-only results out of the change tracker.
					duplicates = (From p In Prescriptions From a In p.Patients Where a.LocalID = patientId AndAlso p.Requested >= startTime Select p).AsNoTracking.ToList
				Else
					duplicates = (From p In Prescriptions From a In p.Patients Where a.NationalID = patientId AndAlso p.Requested >= startTime Select p).AsNoTracking.ToList
				End If
				If IsNothing(duplicates) OrElse duplicates.Count = 0 Then
					Return PatientViewModel.Duplicates.NotADuplicate
				ElseIf duplicates.Count = 1 Then
					If duplicates(0).PrescriptionTypeId = prescriptionTypeId Then
						Return PatientViewModel.Duplicates.DuplicateSameType
					Else
						Return PatientViewModel.Duplicates.DuplicateDifferentType
					End If
				Else
					Return PatientViewModel.Duplicates.MultipleDuplicates
				End If
			Catch ex As Exception
				' A failed query reports no duplicate, so creating the prescription is not
				' blocked.
				Return PatientViewModel.Duplicates.NotADuplicate
			End Try
		Else
			Return PatientViewModel.Duplicates.NotADuplicate
		End If
	End Function

    ''' <summary>
    ''' Plain get/set wrappers over the backing fields; the framework assigns the DbSets through
    ''' these setters.
    ''' </summary>
    Public Property PrescriptionTypes As DbSet(Of PrescriptionType)
        Get
            Return _PrescriptionTypes
        End Get
        Set(value As DbSet(Of PrescriptionType))
            _PrescriptionTypes = value
        End Set
    End Property

    Public Property PrescriptionTypeScanningSequences As DbSet(Of PrescriptionTypeScanningSequence)
        Get
            Return _PrescriptionTypeScanningSequences
        End Get
        Set(value As DbSet(Of PrescriptionTypeScanningSequence))
            _PrescriptionTypeScanningSequences = value
        End Set
    End Property

    Public Property PrescriptionTypeNotes As DbSet(Of PrescriptionTypeNote)
        Get
            Return _PrescriptionTypeNotes
        End Get
        Set(value As DbSet(Of PrescriptionTypeNote))
            _PrescriptionTypeNotes = value
        End Set
    End Property

    Public Property PrescriptionTypeRolePermissions As DbSet(Of PrescriptionTypeRolePermission)
        Get
            Return _PrescriptionTypeRolePermissions
        End Get
        Set(value As DbSet(Of PrescriptionTypeRolePermission))
            _PrescriptionTypeRolePermissions = value
        End Set
    End Property

End Class
