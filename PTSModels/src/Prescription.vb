' Holds one prescription's record: the time and user for each workflow stage, its links to type,
' dispensary, wards, bag, printer and users, and read-only values worked out from them that are
' marked NotMapped so they are never stored. ReachedEPrescribeCutoff and NextActivity both find
' the current step in the same way. They take the non-waiting event with the highest EventID and
' look up its ActivityID in PrescriptionType.PrescriptionTypeScanningSequences to get a sequence
' number. PercentageOfTarget and PercentageOfDeliveryTarget produce percentages that RAGStatus and
' DeliveryRAGStatus turn into "red", "amber" or "green". Navigation properties must be loaded for
' these values to mean anything, because most of them catch every exception and return a default.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

Public Class Prescription
   ''' <summary>
   ''' Each Display Name is a key looked up in My.Resources.DisplayResources rather than literal
   ''' text, so renaming a key means adding a matching resource entry.
   ''' </summary>
   <Display(Name:="PrescriptionID", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public Property PrescriptionID As Integer
   <Display(Name:="TicketNo", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public Property TicketNumber As Integer?
   <NotMapped()>
   Public ReadOnly Property formattedTicketNumber
       Get
           If IsNothing(TicketNumber) Then
               Return ""
           Else
               Select Case TicketNumber
                   Case 0
                       Return ""
                   Case Else
                       Dim formattedNumber As String = ""
                       ' Reading Dispensary throws when the navigation was not loaded. The
                       ' exception is swallowed and formattedNumber stays "", so the result is the
                       ' bare number, for example "42".
                       Try
                           formattedNumber = Dispensary.TicketNumberFormat
                       Catch ex As Exception
                           'Dispensary not loaded in query
                       End Try
                       If formattedNumber.Contains("#") Then
                           formattedNumber = formattedNumber.Replace("#", TicketNumber.Value.ToString)
                       Else
                           formattedNumber = formattedNumber & TicketNumber.Value.ToString
                       End If
                       Return formattedNumber
               End Select
           End If

       End Get
   End Property
   ''' <summary>
   ''' Set to the moment the object is constructed. Rows read back from storage get the stored value
   ''' instead.
   ''' </summary>
   Public Property Created As Date = Date.Now
   <Display(Name:="RequestedDateTime", ResourceType:=GetType(My.Resources.DisplayResources))>
   <Required()>
   Public Property Requested As Date
   <Display(Name:="RequestedBy", ResourceType:=GetType(My.Resources.DisplayResources))>
   <MaxLength(128)>
   Public Property RequestedBy As String
   <Display(Name:="Started", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public Property Started As Date?
   <Display(Name:="StartedBy", ResourceType:=GetType(My.Resources.DisplayResources))>
   <MaxLength(128)>
   Public Property StartedBy As String
   <Display(Name:="Completed", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public Property Completed As Date?
   <Display(Name:="CompletedBy", ResourceType:=GetType(My.Resources.DisplayResources))>
   <MaxLength(128)>
   Public Property CompletedBy As String
   <Display(Name:="Collected", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public Property Collected As Date?
   <Display(Name:="CollectedBy", ResourceType:=GetType(My.Resources.DisplayResources))>
   <MaxLength(128)>
   Public Property CollectedBy As String
   <Display(Name:="Delivered", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public Property Delivered As Date?
   <Display(Name:="DeliveredBy", ResourceType:=GetType(My.Resources.DisplayResources))>
   <MaxLength(128)>
   Public Property DeliveredBy As String
   <Display(Name:="Cancelled", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public Property Cancelled As Date?
   <Display(Name:="CancelledBy", ResourceType:=GetType(My.Resources.DisplayResources))>
   <MaxLength(128)>
   Public Property CancelledBy As String
   <Display(Name:="Bagged", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public Property Bagged As Date?
   <Display(Name:="BaggedBy", ResourceType:=GetType(My.Resources.DisplayResources))>
   <MaxLength(128)>
   Public Property BaggedBy As String
   <Display(Name:="RequiredByDateTime", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public Property TargetCompletionTime As Date
   Public Property FixedCompletionTime As Boolean = False
   <Display(Name:="TargetDeliveryTime", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public Property TargetDeliveryTime As Date?
   <Display(Name:="Status", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public Property Status As PrescriptionStatus
   <NotMapped()>
   Public ReadOnly Property ReachedEPrescribeCutoff As Boolean
     Get
       Try
         If Not IsNothing(Events) Then
           If Events.Count > 0 Then
             Dim cutOff = Me.PrescriptionType.PrescriptionTypeScanningSequences.Where(Function(s) s.ePrescribeCutOff).FirstOrDefault.Sequence
             ' The highest EventID is treated as the most recent event, and waiting events are
             ' skipped, so a step being waited on does not count as reached.
             Dim currentSequence = (From ev In Events.Where(Function(w) w.IsWaiting = False) Order By ev.EventID Descending Select ev).FirstOrDefault.ActivityID
             Dim currentSeq = Me.PrescriptionType.PrescriptionTypeScanningSequences.Where(Function(s) s.ActivityId = currentSequence).FirstOrDefault.Sequence
             If currentSeq >= cutOff Then
               Return True
             Else
               Return False
             End If
           Else
             Return False
           End If
         Else
           Return False
         End If
       Catch ex As Exception
         Return False
       End Try
     End Get
   End Property
   <NotMapped()>
   <Display(Name:="PercentageOfTarget", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public ReadOnly Property PercentageOfTarget As Double
     Get
       Try
         Dim timeExpired As Long
         Dim targetTime As Long
         ' A Pending row with a ParentPrescriptionID measures from Created instead. Its allowed
         ' span runs to Requested and its elapsed span runs to Completed or now.
         If Status = PrescriptionStatus.Pending And Not IsNothing(ParentPrescriptionID) Then
           'This is a pending copy
           timeExpired = DateDiff(DateInterval.Minute, Created, Requested)
           targetTime = DateDiff(DateInterval.Minute, Created, IIf(IsNothing(Completed), DateTime.Now, Completed))
         Else
           timeExpired = DateDiff(DateInterval.Minute, IIf(IsNothing(Started), Requested, Started), TargetCompletionTime)
           targetTime = DateDiff(DateInterval.Minute, IIf(IsNothing(Started), Requested, Started), IIf(IsNothing(Completed), DateTime.Now, Completed))
         End If

         Dim result As Double
         ' DateDiff returns Long but / produces a Double. A zero allowed span with positive
         ' elapsed time therefore gives infinity, which the next line clamps to 100. Any exception
         ' returns 0.
         result = ((targetTime) / (timeExpired)) * 100
         If result > 100 Then result = 100
         If result < 0 Then result = 0
         Return result
       Catch ex As Exception
         Return 0
       End Try
     End Get
   End Property
   <NotMapped()>
   <Display(Name:="PercentageOfDeliveryTarget", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public ReadOnly Property PercentageOfDeliveryTarget As Double
     Get
       Try
         If TargetDeliveryTime.HasValue Then
           Dim timeExpired = DateDiff(DateInterval.Minute, IIf(IsNothing(Started), Requested, Started), TargetDeliveryTime.Value)
           Dim targetTime = DateDiff(DateInterval.Minute, IIf(IsNothing(Started), Requested, Started), IIf(IsNothing(Delivered), DateTime.Now, Delivered))
           Dim result As Double
           result = ((targetTime) / (timeExpired)) * 100
           If result > 100 Then result = 100
           If result < 0 Then result = 0
           Return result
         Else
           Return 0
         End If
       Catch ex As Exception
         Return 0
       End Try
     End Get
   End Property
   <NotMapped()>
   <Display(Name:="RAGStatus", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public ReadOnly Property RAGStatus As String
     Get
       If Not IsNothing(Me.PrescriptionType) Then
         If Me.PrescriptionType.AmberMethod = PrescriptionType.AmberMethodologies.PercentageOftarget Then
           If PercentageOfTarget >= 100 Then
             Return "red"
           ElseIf PercentageOfTarget > Me.PrescriptionType.AmberNumber Then
             Return "amber"
           Else
             Return "green"
           End If
         ElseIf Me.PrescriptionType.AmberMethod = PrescriptionType.AmberMethodologies.MinutesUntilTarget Then
           ' Uses the completion time, or now while still open. It is red after
           ' TargetCompletionTime, and amber within AmberNumber minutes before it. With a 12:00
           ' target and AmberNumber 30, 11:40 is amber and exactly 11:30 is green.
           Dim completionTime As Date = IIf(IsNothing(Completed), DateTime.Now, Completed)
           If completionTime > TargetCompletionTime Then
             Return "red"
           ElseIf completionTime > DateAdd(DateInterval.Minute, 0 - Me.PrescriptionType.AmberNumber, TargetCompletionTime) Then
             Return "amber"
           Else
             Return "green"
           End If
         Else
           Return "green"
         End If
       Else
         Return "green"
       End If
     End Get
   End Property
   <NotMapped()>
   <Display(Name:="DeliveryRAGStatus", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public ReadOnly Property DeliveryRAGStatus As String
     Get
       If Not IsNothing(Me.PrescriptionType) Then
         If Me.PrescriptionType.AmberMethod = PrescriptionType.AmberMethodologies.PercentageOftarget Then
           If PercentageOfDeliveryTarget >= 100 Then
             Return "red"
           ElseIf PercentageOfDeliveryTarget > Me.PrescriptionType.AmberNumber Then
             Return "amber"
           Else
             Return "green"
           End If
         ElseIf Me.PrescriptionType.AmberMethod = PrescriptionType.AmberMethodologies.MinutesUntilTarget Then
           ' The minutes branch needs a target delivery time to compare against and gives green
           ' without one.
           If TargetDeliveryTime IsNot Nothing Then
             Dim deliveryTime As Date = IIf(IsNothing(Delivered), DateTime.Now, Delivered)
             If deliveryTime > TargetDeliveryTime Then
               Return "red"
             ElseIf deliveryTime > DateAdd(DateInterval.Minute, 0 - Me.PrescriptionType.AmberNumber, TargetDeliveryTime.Value) Then
               Return "amber"
             Else
               Return "green"
             End If
           Else
             Return "green"
           End If
         Else
           Return "green"
         End If
       Else
         Return "green"
       End If
     End Get
   End Property
   <NotMapped()>
   Public ReadOnly Property NextActivity As Activity
     Get
       Try
         Dim currentSequence As Integer
         'Get current Sequence
         If Not IsNothing(Events) Then
           If Events.Count > 0 Then
             Dim currentActivityId = (From ev In Events.Where(Function(w) w.IsWaiting = False) Order By ev.EventID Descending Select ev).FirstOrDefault.ActivityID
             ' This reads PrescriptionType before the later Nothing check. Events without a loaded
             ' type therefore throw here and yield Nothing through the catch.
             currentSequence = Me.PrescriptionType.PrescriptionTypeScanningSequences.Where(Function(s) s.ActivityId = currentActivityId).FirstOrDefault.Sequence
           Else
             ' With no events, every step whose sequence is above 0 counts as still to come.
             currentSequence = 0
           End If
         Else
           currentSequence = 0
         End If

         If Not IsNothing(Me.PrescriptionType) Then
           For Each pts In Me.PrescriptionType.PrescriptionTypeScanningSequences.Where(Function(a) a.Sequence > currentSequence).OrderBy(Function(o) o.Sequence).ToList
             If Not pts.IsOptional Then
               ' Looks the activity up again by ActivityId and returns the Activity of the first
               ' scanning-sequence entry sharing that id.
               Return Me.PrescriptionType.PrescriptionTypeScanningSequences.Where(Function(a) a.ActivityId = pts.ActivityId).Select(Function(a) a.Activity).FirstOrDefault
             End If
           Next
           Return Nothing
         Else
           Return Nothing
         End If
       Catch ex As Exception
         Return Nothing
       End Try
     End Get
   End Property

   <Required()>
   Public Property OriginalDispensaryId As Integer
   <Required()>
   Public Property DispensaryId As Integer
   Public Property PrinterId As Integer
   Public Property LabelPrinted As Date?
   Public Property BagId As Integer?
   Public Property ParentPrescriptionID As Integer?
   <Display(Name:="RepeatDate", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public Property RepeatDate As Date?
   <Required()>
   Public Property PrescriptionTypeId As Integer
   <Display(Name:="Type", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public Overridable Property PrescriptionType As PrescriptionType
   Public Property OriginalPrescriptionTypeId As Integer
   <Display(Name:="Bag", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public Overridable Property Bag As Bag
   <Display(Name:="Printer", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public Overridable Property Printer As Printer
   <Display(Name:="Dispensary", ResourceType:=GetType(My.Resources.DisplayResources))>
   Public Overridable Property Dispensary As Dispensary
   Public Property OriginatingWardId As Integer
   ''' <summary>
   ''' ForeignKey pins each Ward navigation to its own id column, because two Ward links exist on
   ''' this class.
   ''' </summary>
   <Display(Name:="OriginatingWard", ResourceType:=GetType(My.Resources.DisplayResources))>
   <ForeignKey("OriginatingWardId")>
   Public Overridable Property OriginatingWard As Ward
   Public Property CurrentWardId As Integer
   <Display(Name:="CurrentWard", ResourceType:=GetType(My.Resources.DisplayResources))>
   <ForeignKey("CurrentWardId")>
   Public Overridable Property CurrentWard As Ward
   Public Overridable Property Patients As List(Of Patient)
   Public Overridable Property PrescriptionNotes As List(Of PrescriptionNote)

   Public Overridable Property Events As List(Of [Event])
   ''' <summary>
   ''' Each user link is keyed by the matching string column, such as RequestedBy with its
   ''' 128-character limit, rather than an integer id.
   ''' </summary>
   <Display(Name:="RequestedBy", ResourceType:=GetType(My.Resources.DisplayResources))>
   <ForeignKey("RequestedBy")>
   Public Overridable Property RequestedByUser As PTSUser
   <Display(Name:="StartedBy", ResourceType:=GetType(My.Resources.DisplayResources))>
   <ForeignKey("StartedBy")>
   Public Overridable Property StartedByUser As PTSUser
   <Display(Name:="CompletedBy", ResourceType:=GetType(My.Resources.DisplayResources))>
   <ForeignKey("CompletedBy")>
   Public Overridable Property CompletedByUser As PTSUser
   <Display(Name:="CollectedBy", ResourceType:=GetType(My.Resources.DisplayResources))>
   <ForeignKey("CollectedBy")>
   Public Overridable Property CollectedByUser As PTSUser
   <Display(Name:="DeliveredBy", ResourceType:=GetType(My.Resources.DisplayResources))>
   <ForeignKey("DeliveredBy")>
   Public Overridable Property DeliveredByUser As PTSUser
   <Display(Name:="BaggedBy", ResourceType:=GetType(My.Resources.DisplayResources))>
   <ForeignKey("BaggedBy")>
   Public Overridable Property BaggedByUser As PTSUser
   <Display(Name:="CancelledBy", ResourceType:=GetType(My.Resources.DisplayResources))>
   <ForeignKey("CancelledBy")>
   Public Overridable Property CancelledByUser As PTSUser
   ''' <summary>
   ''' These two collections start as empty lists on new instances. Patients, PrescriptionNotes and
   ''' Events start as Nothing, which is why Events is checked with IsNothing before use.
   ''' </summary>
   Public Overridable Property PrescriptionChangeAudits As New List(Of PrescriptionChangeAudit)
   Public Overridable Property Attachments As New List(Of PrescriptionAttachment)
   ''' <summary>
   ''' Members take underlying values 0–8 in declared order, so reordering or inserting members
   ''' changes their numbers. Pending is the only member this class reads, in PercentageOfTarget.
   ''' </summary>
   Enum PrescriptionStatus
     <Display(Name:="StatusPending", ResourceType:=GetType(My.Resources.DisplayResources))>
     Pending
     <Display(Name:="StatusIncomplete", ResourceType:=GetType(My.Resources.DisplayResources))>
     Incomplete
     <Display(Name:="StatusSuspended", ResourceType:=GetType(My.Resources.DisplayResources))>
     Suspended
     <Display(Name:="StatusComplete", ResourceType:=GetType(My.Resources.DisplayResources))>
     Complete
     <Display(Name:="StatusWaitingForCollection", ResourceType:=GetType(My.Resources.DisplayResources))>
     WaitingForCollection
     <Display(Name:="StatusCollected", ResourceType:=GetType(My.Resources.DisplayResources))>
     Collected
     <Display(Name:="StatusWaitingForDelivery", ResourceType:=GetType(My.Resources.DisplayResources))>
     WaitingForDelivery
     <Display(Name:="StatusDelivered", ResourceType:=GetType(My.Resources.DisplayResources))>
     Delivered
     <Display(Name:="StatusCancelled", ResourceType:=GetType(My.Resources.DisplayResources))>
     Cancelled
   End Enum

 End Class
