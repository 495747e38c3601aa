' Turns a user's saved homepage view into a readable summary of its filters and sort order, either
' as an HTML breadcrumb list or as a plain sentence. GetUserViewFilterDescription loads the view
' and walks the tab's filters grouped by FilterGroup. For each FieldToFilter it appends a label
' and the filter's values, looking IDs up in the context's sets (Drugs, Wards, Users, Notes and
' others) and expanding relative date tokens such as {TODAY} or {THISMONTH:-1} into concrete
' ranges. Sorts are described after the filters, in HTML mode only. FormatFilterText is the shared
' step that HTML-encodes free-text values unless plain text was asked for.
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Builds the description in one string, strResult, in a single pass over the filters and then
    ''' the sorts. It returns an empty string when no view is found or when the view's HomepageTabID
    ''' is 0. With textOnly the result is a sentence ending in a period; otherwise it is an ol
    ''' element whose li items hold one filter group each.
    ''' </summary>
    Public Function GetUserViewFilterDescription(ByVal userViewID As Integer, ByVal userID As String, Optional textOnly As Boolean = False) As String

        ' GetUserView takes the user ID first and the view ID second, which is the reverse of this
        ' method's parameter order.
        Dim objUserView As UserView = GetUserView(userID, userViewID)

        If IsNothing(objUserView) Then
            Return ""
        Else
            ' A view whose HomepageTabID is 0 returns here, so HomepageTab is never read for it.
            If objUserView.HomepageTabID = 0 Then Return ""

            Dim strResult As String = ""
            ' Only HTML mode opens the breadcrumb list. Text mode starts empty, and the closing
            ' step at the end adds "." instead of "</ol>".
            If Not textOnly Then
                strResult = "<ol class='breadcrumb' style='padding-left:0px;margin-top:0px;margin-bottom:0px;'>"
            End If

            ' intLastFilterGroup starts at 0, so the first filter with a nonzero group counts as a
            ' change of group and opens the first item.
            Dim intLastFilterGroup As Integer = 0, intFilterGroup = 1
            ' The later OrderBy sets the main key, so filters arrive grouped by FilterGroup. The
            ' separator logic below depends on this, because it treats every change of group as a
            ' new breadcrumb item.
            For Each objFilter In objUserView.HomepageTab.HomepageTabFilters.OrderBy(Function(a) a.HomepageTabFilterID).OrderBy(Function(b) b.FilterGroup)
                intFilterGroup = objFilter.FilterGroup

                ' Worked example: filters A and B in group 1 and C in group 2 give "<li>A and
                ' B</li><li>C" in HTML mode and " A and B C" in text mode.
                If intFilterGroup <> intLastFilterGroup Then
                    If intLastFilterGroup = 0 Then
                        If Not textOnly Then
                            strResult &= "<li>"
                        Else
                            strResult &= " "
                        End If
                    Else
                        If Not textOnly Then
                            strResult &= "</li><li>"
                        Else
                            strResult &= " "
                        End If
                    End If
                    intLastFilterGroup = intFilterGroup

                Else
                    ' Filters that share a group are joined with the lower-cased And resource, so
                    ' they read as one combined condition.
                    strResult &= " " & My.Resources.DisplayResources._And.ToLower & " "
                End If

                ' Each case appends its own label and values. A FieldToFilter that matches no case
                ' appends nothing, but the group separator above has already been written.
                Select Case objFilter.FieldToFilter
                    Case "PatientID"
                        ' The CDPATID setting decides which identifier label is shown. "LOCAL"
                        ' selects the LOCALID label, and any other value falls through to
                        ' NATIONALID.
                        If GetAppSetting("CDPATID") = "LOCAL" Then
                            strResult &= GetAppSetting("LOCALID") & " is " & FormatFilterText(objFilter.Values, textOnly)
                        Else
                            strResult &= GetAppSetting("NATIONALID") & " is " & FormatFilterText(objFilter.Values, textOnly)
                        End If

                    Case "PatientLocalId"
                        strResult &= GetAppSetting("LOCALID") & " is " & FormatFilterText(objFilter.Values, textOnly)

                    Case "PatientNationalId"
                        strResult &= GetAppSetting("NATIONALID") & " is " & FormatFilterText(objFilter.Values, textOnly)

                    Case "PatientName"
                        strResult &= My.Resources.DisplayResources.Patient & " is " & FormatFilterText(objFilter.Values, textOnly)

                    Case "Supplier"
                        strResult &= "Supplier is " & FormatFilterText(objFilter.Values, textOnly)

                    Case "TransactionType"
                        strResult &= My.Resources.DisplayResources.Type & " is "
                        ' Each comma-separated part goes through CInt into TypeOfTransaction, so a
                        ' part that is not numeric throws here.
                        For Each strType In Split(objFilter.Values, ",")
                            Dim intType As WardStockTransaction.TypeOfTransaction = CInt(strType)
                            strResult &= PTSHelpers.GetDisplayName1(intType) & ", "
                        Next

                        ' Every list case follows the same pattern: each item is appended with ",
                        ' " and the last separator is trimmed afterwards. For example "A, B, "
                        ' becomes "A, B".
                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "Status"
                        strResult &= My.Resources.DisplayResources.Status & " "
                        For Each intStatusID In Split(objFilter.Values, ",")
                            ' Status IDs that match none of the listed statuses append nothing and
                            ' are left out of the text.
                            Select Case CInt(intStatusID)
                                Case Prescription.PrescriptionStatus.Pending
                                    strResult &= My.Resources.DisplayResources.Pending & ", "
                                Case Prescription.PrescriptionStatus.Incomplete
                                    strResult &= My.Resources.DisplayResources.Incomplete & ", "
                                Case Prescription.PrescriptionStatus.Suspended
                                    strResult &= My.Resources.DisplayResources.Suspended & ", "
                                Case Prescription.PrescriptionStatus.Complete
                                    strResult &= My.Resources.DisplayResources.Completed & ", "
                                Case Prescription.PrescriptionStatus.WaitingForCollection
                                    strResult &= My.Resources.DisplayResources.WaitingForCollection & ", "
                                Case Prescription.PrescriptionStatus.Collected
                                    strResult &= My.Resources.DisplayResources.Collected & ", "
                                Case Prescription.PrescriptionStatus.WaitingForDelivery
                                    strResult &= My.Resources.DisplayResources.WaitingForDelivery & ", "
                                Case Prescription.PrescriptionStatus.Delivered
                                    strResult &= My.Resources.DisplayResources.Delivered & ", "
                                Case Prescription.PrescriptionStatus.Cancelled
                                    strResult &= My.Resources.DisplayResources.Cancelled & ", "
                            End Select
                        Next

                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "DrugId"
                        strResult &= My.Resources.DisplayResources.Drugs & ": "
                        For Each strDrug In Split(objFilter.Values, ",")
                            ' A DrugID with no matching drug makes FirstOrDefault return Nothing,
                            ' and & turns that into an empty entry between two commas.
                            strResult &= Drugs.Where(Function(dr) dr.DrugID = strDrug).Select(Function(dr) dr.Description).FirstOrDefault & ", "
                        Next

                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "SuspendDuration"
                        ' Values must hold at least two comma-separated parts; with only one,
                        ' strs(1) is out of range and this throws. Both parts are encoded. The ",
                        ' " added at the end is trimmed straight away, so the text ends with the
                        ' second part. The four duration cases below have the same shape.
                        Dim strs = Split(objFilter.Values, ",")
                        strResult = strResult & My.Resources.DisplayResources.SuspendDuration & " " & FormatFilterText(strs(0), textOnly) & " " & FormatFilterText(strs(1).ToString, textOnly) & ", "
                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "DurationReqestedToStart"
                        Dim strs = Split(objFilter.Values, ",")
                        strResult = strResult & My.Resources.DisplayResources.DurationReqestedToStart & " " & FormatFilterText(strs(0), textOnly) & " " & FormatFilterText(strs(1).ToString, textOnly) & ", "
                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "DurationStartToCompletion"
                        Dim strs = Split(objFilter.Values, ",")
                        strResult = strResult & My.Resources.DisplayResources.DurationStartToCompletion & " " & FormatFilterText(strs(0), textOnly) & " " & FormatFilterText(strs(1).ToString, textOnly) & ", "
                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "DurationCompletionToCollection"
                        Dim strs = Split(objFilter.Values, ",")
                        strResult = strResult & My.Resources.DisplayResources.DurationCompletionToCollection & " " & FormatFilterText(strs(0), textOnly) & " " & FormatFilterText(strs(1).ToString, textOnly) & ", "
                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "DurationCollectionToDelivery"
                        Dim strs = Split(objFilter.Values, ",")
                        strResult = strResult & My.Resources.DisplayResources.DurationCollectionToDelivery & " " & FormatFilterText(strs(0), textOnly) & " " & FormatFilterText(strs(1).ToString, textOnly) & ", "
                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "RAGStatus"
                        Dim strColours = Split(objFilter.Values, ",")
                        strResult = strResult & My.Resources.DisplayResources.RAGStatus & " "
                        For Each strColour In strColours
                            ' Colours are matched case-sensitively against the lower-case words,
                            ' and any other string adds nothing.
                            Select Case strColour
                                Case "red"
                                    strResult = strResult & My.Resources.DisplayResources.Red & ", "
                                Case "amber"
                                    strResult = strResult & My.Resources.DisplayResources.Amber & ", "
                                Case "green"
                                    strResult = strResult & My.Resources.DisplayResources.Green & ", "
                            End Select
                        Next
                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "PrescriptionId", "TicketNumber"
                        ' IIf chooses the label by field name; both resource strings are read
                        ' either way.
                        strResult &= IIf(objFilter.FieldToFilter = "PrescriptionId", My.Resources.DisplayResources.PrescriptionID & " ", My.Resources.DisplayResources.TicketNo & " ")
                        strResult = strResult & FormatFilterText(objFilter.Values, textOnly)

                    Case "BagId"
                        ' The loop variable's Integer type converts each part before the Try is
                        ' entered, so a non-numeric part throws outside the Try block.
                        For Each intBagId As Integer In Split(objFilter.Values, ",")
                            Try
                                ' An unknown BagID leaves objBag as Nothing, and objBag.Wards then
                                ' throws. The empty Catch means that bag contributes nothing. A
                                ' found bag is written as its ward descriptions joined by ", ",
                                ' then a space and the bag description.
                                Dim objBag As Bag = Bags.Where(Function(b) b.BagID = intBagId).FirstOrDefault()
                                strResult = strResult & String.Join(", ", objBag.Wards.Select(Function(w) w.Description)) & " " & objBag.Description & ", "
                            Catch ex As Exception
                            End Try
                        Next
                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "PrinterId"
                        For Each intPrinter As Integer In Split(objFilter.Values, ",")
                            ' The Printer label is repeated before every printer rather than
                            ' written once.
                            strResult &= My.Resources.DisplayResources.Printer & " " & Printers.Where(Function(p) p.PrinterID = intPrinter).Select(Function(p) p.Description).FirstOrDefault & ", "
                        Next

                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "CurrentWardGroupId", "OriginatingWardId", "CurrentWardId", "WardId"
                        ' Ward groups get their own label and lookup. OriginatingWardId is
                        ' labelled OriginatingWard, while both CurrentWardId and WardId are
                        ' labelled CurrentWard.
                        If objFilter.FieldToFilter = "CurrentWardGroupId" Then
                            strResult = strResult & My.Resources.DisplayResources.WardGroup & " is "
                            For Each strWardGroup In Split(objFilter.Values, ",")
                                strResult &= WardGroups.Where(Function(w) w.WardGroupID = strWardGroup).Select(Function(w) w.Description).FirstOrDefault & ", "
                            Next
                        Else
                            strResult &= IIf(objFilter.FieldToFilter = "OriginatingWardId", My.Resources.DisplayResources.OriginatingWard, My.Resources.DisplayResources.CurrentWard) & " is "
                            For Each strWardID In Split(objFilter.Values, ",")
                                ' "{DEFAULT}" is matched here in any letter case, unlike the
                                ' dispensary check further down. It is replaced by the description
                                ' of the requesting user's default ward.
                                If strWardID.ToUpper = "{DEFAULT}" Then
                                    Try
                                        ' GetUserDetails is called again for each check. The
                                        ' DefaultWard label is used when the user has no wards, an
                                        ' empty ward list, or when any exception occurs. If wards
                                        ' exist but none is marked IsDefault, the entry is empty.
                                        If IsNothing(GetUserDetails(userID, False).UserWards) Then
                                            strResult &= My.Resources.DisplayResources.DefaultWard & ", "
                                        ElseIf GetUserDetails(userID, False).UserWards.Count = 0 Then
                                            strResult &= My.Resources.DisplayResources.DefaultWard & ", "
                                        Else
                                            strResult &= GetUserDetails(userID, False).UserWards.Where(Function(a) a.IsDefault).Select(Function(b) b.Ward.Description).FirstOrDefault & ", "
                                        End If
                                    Catch ex As Exception
                                        strResult &= My.Resources.DisplayResources.DefaultWard & ", "
                                    End Try
                                Else
                                    strResult &= Wards.Where(Function(w) w.WardID = strWardID).Select(Function(w) w.Description).FirstOrDefault & ", "
                                End If
                            Next
                        End If

                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "PrescriptionTypeId"
                        For Each intType As Integer In Split(objFilter.Values, ",")
                            strResult &= PrescriptionTypes.Where(Function(p) p.PrescriptionTypeID = intType).Select(Function(p) p.Description).FirstOrDefault & ", "
                        Next

                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "StartedBy", "CompletedBy", "CollectedBy", "DeliveredBy", "CancelledBy", "InstigatorID", "WitnessID"
                        ' "{CURRENT}" is replaced with the requesting user's ID before splitting,
                        ' so one saved view shows each user their own records.
                        objFilter.Values = objFilter.Values.Replace("{CURRENT}", userID)
                        ' Example labels: "StartedBy" becomes "Started by ", "InstigatorID"
                        ' becomes "Instigator " and "WitnessID" becomes "Witness ".
                        strResult &= objFilter.FieldToFilter.Replace("By", " by ").Replace("ID", " ")
                        For Each strUserID In Split(objFilter.Values, ",")
                            ' Names are looked up by Id in the Identity Users set and encoded. An
                            ' unknown ID gives Nothing, which shows as an empty entry.
                            strResult &= FormatFilterText((From u In Me.Users Where u.Id = strUserID Select u.Name).FirstOrDefault, textOnly) & ", "
                        Next
                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "PTSUserId"
                        strResult &= "User is "
                        For Each strUserID In Split(objFilter.Values, ",")
                            ' Same user lookup as the case above, but under a fixed "User is "
                            ' label and without the {CURRENT} substitution.
                            strResult &= FormatFilterText((From u In Me.Users Where u.Id = strUserID Select u.Name).FirstOrDefault, textOnly) & ", "
                        Next
                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "DispensaryId", "PTSUserDispensaryId"
                        ' No label comes before dispensary names; only the descriptions are
                        ' listed.
                        For Each strDispensaryID In Split(objFilter.Values, ",")
                            ' Unlike the ward case, this is an exact-case comparison, so only
                            ' "{DEFAULT}" in upper case resolves to the user's default dispensary.
                            ' Its fallbacks mirror the ward case.
                            If strDispensaryID = "{DEFAULT}" Then
                                Try
                                    If IsNothing(GetUserDetails(userID, False).UserDispensaries) Then
                                        strResult &= My.Resources.DisplayResources.DefaultDispensary & ", "
                                    ElseIf GetUserDetails(userID, False).UserDispensaries.Count = 0 Then
                                        strResult &= My.Resources.DisplayResources.DefaultDispensary & ", "
                                    Else
                                        strResult &= GetUserDetails(userID, False).UserDispensaries.Where(Function(a) a.isDefault).Select(Function(b) b.Dispensary.Description).FirstOrDefault & ", "
                                    End If
                                Catch ex As Exception
                                    strResult &= My.Resources.DisplayResources.DefaultDispensary & ", "
                                End Try
                            Else
                                strResult &= Dispensaries.Where(Function(d) d.DispensaryID = strDispensaryID).Select(Function(d) d.Description).FirstOrDefault & ", "
                            End If
                        Next
                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "JobRoleIdUI", "PTSUserJobRoleId"
                        ' intType is a String here, inferred from Split, and only the job role
                        ' descriptions are written, with no label.
                        For Each intType In Split(objFilter.Values, ",")
                            strResult &= JobRoles.Where(Function(d) d.JobRoleID = intType).Select(Function(d) d.Description).FirstOrDefault & ", "
                        Next
                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If
                    Case "ActivityId"
                        Dim intEmbargo As Integer = 0
                        For Each strActivity In Split(objFilter.Values, ",")
                            ' Each part has the form "id:embargo". For example "12:1" shows
                            ' activity 12 with the WaitingFor prefix, while "12" has no second
                            ' element, so the Catch sets intEmbargo to 0. A non-numeric id throws
                            ' on the next line.
                            Dim strActivityArray = strActivity.Split(":")
                            Dim intActivityId As Integer = strActivityArray(0)
                            Try : intEmbargo = strActivityArray(1) : Catch ex As Exception : intEmbargo = 0 : End Try
                            Dim objActivity As Activity = Activities.Where(Function(a) a.ActivityID = intActivityId).FirstOrDefault()
                            ' IIf evaluates both branches, so both read the description; an
                            ' ActivityID missing from Activities shows no name.
                            strResult += IIf(intEmbargo = 1, My.Resources.DisplayResources.WaitingFor & " " & objActivity?.Description, objActivity?.Description) & ", "
                        Next
                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "NoteId", "ErrorId", "SuspensionId", "CancellationId", "SystemNoteId", "CollectionId", "DeliveryId"
                        For Each intNote In Split(objFilter.Values, ",")
                            ' When Exclude is set, the Excluding label is written before every
                            ' note entry, not only the first.
                            If objFilter.Exclude Then
                                strResult &= My.Resources.DisplayResources.Excluding & " " & Notes.Where(Function(n) n.NoteID = intNote).Select(Function(n) n.AbbreviatedText).FirstOrDefault & ", "
                            Else
                                strResult &= Notes.Where(Function(n) n.NoteID = intNote).Select(Function(n) n.AbbreviatedText).FirstOrDefault & ", "
                            End If
                        Next
                        If strResult.EndsWith(", ") Then
                            strResult = Left(strResult, Len(strResult) - 2)
                        End If

                    Case "Requested", "Started", "Completed", "Collected", "Delivered", "Cancelled", "Bagged", "TargetCompletionTime", "TargetDeliveryTime", "ErrorRecordedDate", "CancellationRecordedDate", "SuspensionRecordedDate", "OtherNoteRecordedDate", "SystemNoteRecordedDate", "CollectionNoteRecordedDate", "DeliveryNoteRecordedDate", "TransactionDate", "RepeatDate"
                        strResult &= PTSHelpers.CamelCaseConverter(objFilter.FieldToFilter) & " "

                        ' Values holds a start and an optional end, separated by a comma. Each is
                        ' either a literal date for CDate or a token of the form {NAME} or
                        ' {NAME:n}.
                        Dim values As String() = Split(objFilter.Values, ",")
                        Dim firstValue As String = Nothing
                        Dim secondValue As String = Nothing
                        Dim intInterval As Integer = 0
                        firstValue = values(0)   ' value could be '1', '2012-12-12' or '{THISWEEK:-2+1 ?
                        If values.Length > 1 Then
                            secondValue = values(1)   ' value would be null or '2012-12-12'
                        End If
                        Dim d1 As Date
                        Dim d2 As Date
                        Dim dtFrom As Date
                        Dim dtTo As Date

                        If firstValue.Contains("{") Then
                            If firstValue.Contains(":") Then
                                Try
                                    ' "{TODAY:-3}" splits to "-3}", loses the brace to give "-3",
                                    ' and converts to -3. Text that does not convert to an Integer
                                    ' is caught and becomes 0.
                                    intInterval = firstValue.Split(":")(1).Replace("}", "") 'value could be "-2+1"
                                Catch ex As Exception
                                    intInterval = 0
                                End Try
                            Else
                                intInterval = 0
                            End If
                            ' The name part is taken before the colon, without braces, so
                            ' "{THISMONTH:-1}" gives "THISMONTH". A name that matches no case
                            ' leaves dtFrom at its default Date value.
                            Dim str1 As String = firstValue.Split(":")(0).Replace("{", "").Replace("}", "")
                            Select Case str1
                                Case "TODAY"
                                    d1 = Today
                                    dtFrom = d1.AddDays(intInterval)
                                    ' A negative TODAY interval with no end becomes a range ending
                                    ' today: "{TODAY:-7}" reads as seven days ago through today.
                                    ' With a zero or positive interval and no end, the filter is
                                    ' shown as a single "on" date.
                                    If secondValue Is Nothing And intInterval < 0 Then secondValue = "{TODAY}"
                                Case "THISWEEK"
                                    d1 = Today
                                    ' (DayOfWeek + 6) Mod 7 counts the days back to Monday: Sunday
                                    ' (0) gives 6, Monday (1) gives 0 and Wednesday (3) gives 2.
                                    dtFrom = d1.AddDays(0 - ((Date.Today.DayOfWeek + 6) Mod 7))
                                    ' Each interval step is 7 days, so an interval of -2 moves the
                                    ' start 14 days earlier.
                                    dtFrom = dtFrom.AddDays(7 * intInterval)
                                    If secondValue Is Nothing Then secondValue = "{THISWEEK}"
                                Case "THISMONTH"
                                    d1 = New Date(Today.Year, Today.Month, 1)
                                    dtFrom = d1.AddMonths(intInterval)
                                    ' A missing end defaults to the same token without an
                                    ' interval, so the range runs to the end of the current
                                    ' period. For example "{THISMONTH:-3}" covers the first day
                                    ' three months back through the last day of this month.
                                    If secondValue Is Nothing Then secondValue = "{THISMONTH}"
                                Case "THISYEAR"
                                    d1 = New Date(Today.Year, 1, 1)
                                    dtFrom = d1.AddYears(intInterval)
                                    If secondValue Is Nothing Then secondValue = "{THISYEAR}"
                                Case "NOW"
                                    d1 = DateTime.Now
                                    ' For NOW the interval counts minutes, so "{NOW:-60}" starts
                                    ' one hour before the current time.
                                    dtFrom = d1.AddMinutes(intInterval)
                                    If secondValue Is Nothing Then secondValue = "{NOW}"
                            End Select
                        Else
                            ' A literal start is parsed by CDate using the current culture, and
                            ' text that cannot be parsed throws.
                            dtFrom = CDate(firstValue)
                        End If

                        ' The end value is parsed with its own interval, because intInterval is
                        ' reassigned below. The default end tokens set above have no colon, so
                        ' their interval is 0.
                        If Not IsNothing(secondValue) Then
                            If secondValue.Contains("{") Then
                                If secondValue.Contains(":") Then
                                    Try
                                        intInterval = secondValue.Split(":")(1).Replace("}", "") 'value could be "-2+1"
                                    Catch ex As Exception
                                        intInterval = 0
                                    End Try
                                Else
                                    intInterval = 0
                                End If
                                Dim str2 As String = secondValue.Split(":")(0).Replace("{", "").Replace("}", "")
                                Select Case str2
                                    Case "TODAY"
                                        d2 = Today
                                        ' A TODAY end is shifted by whole days, the same way as a
                                        ' TODAY start.
                                        dtTo = d2.AddDays(intInterval)
                                    Case "THISWEEK"
                                        ' The week end is counted from this week's Monday, using
                                        ' the second value's own interval. With {THISWEEK} alone,
                                        ' dtTo is six days after this week's Monday.
                                        dtTo = Today.AddDays(0 - ((Date.Today.DayOfWeek + 6) Mod 7))
                                        dtTo = dtTo.AddDays(7 * intInterval + 6)
                                    Case "THISMONTH"
                                        d2 = New Date(Today.Year, Today.Month, 1)
                                        ' Adding interval + 1 months to the first of the month and
                                        ' stepping back a day gives that month's last day.
                                        ' "{THISMONTH}" gives the last day of this month, and
                                        ' "{THISMONTH:-1}" gives the last day of last month.
                                        dtTo = d2.AddMonths(intInterval + 1)
                                        dtTo = dtTo.AddDays(-1)
                                    Case "THISYEAR"
                                        d2 = New Date(Today.Year, 1, 1)
                                        ' The same step-back gives the last day of the year offset
                                        ' by the interval; "{THISYEAR}" ends on the last day of
                                        ' this year.
                                        dtTo = d2.AddYears(intInterval + 1)
                                        dtTo = dtTo.AddDays(-1)
                                    Case "NOW"
                                        d2 = DateTime.Now
                                        dtTo = d2.AddMinutes(intInterval)
                                End Select
                            Else
                                ' A literal end is parsed by CDate the same way as a literal
                                ' start.
                                dtTo = CDate(secondValue)
                            End If
                            ' Only a start whose name part is NOW prints hours and minutes. Every
                            ' other range prints dates alone, with " 23:59:59" after the end date,
                            ' so any time in a literal end value is not shown.
                            If firstValue.Split(":")(0).Replace("{", "").Replace("}", "") = "NOW" Then
                                strResult &= My.Resources.DisplayResources.Between & " " & dtFrom.ToString("dd/MM/yyyy HH:mm") & " " & My.Resources.DisplayResources._And.ToLower() & " " & dtTo.ToString("dd/MM/yyyy HH:mm")
                            Else
                                strResult &= My.Resources.DisplayResources.Between & " " & dtFrom.ToString("dd/MM/yyyy") & " " & My.Resources.DisplayResources._And.ToLower() & " " & dtTo.ToString("dd/MM/yyyy") & " 23:59:59"
                            End If
                        Else
                            ' This branch is reached only for a literal single date, a TODAY token
                            ' with a non-negative interval, or an unrecognised token, because the
                            ' other tokens always set an end value.
                            strResult &= "on " & dtFrom.ToString("dd/MM/yyyy")
                        End If

                    Case "PercentOfTarget"
                        ' The value is encoded and then followed by "%", so it is expected as a
                        ' bare number.
                        strResult = strResult & My.Resources.DisplayResources.PercentageOfTarget & " " & FormatFilterText(objFilter.Values, textOnly) & "%"

                    Case "PercentOfDeliveryTarget"
                        strResult = strResult & My.Resources.DisplayResources.PercentageOfDeliveryTarget & " " & FormatFilterText(objFilter.Values, textOnly) & "%"

                    Case "ErrorRecorded", "CancellationRecorded", "SuspensionRecorded", "SystemNoteRecorded", "OtherNoteRecorded", "CollectionNoteRecorded", "DeliveryNoteRecorded"
                        ' The regex puts a space before each capital letter, so "ErrorRecorded"
                        ' becomes " Error Recorded", including the leading space.
                        Dim s As String = System.Text.RegularExpressions.Regex.Replace(objFilter.FieldToFilter, "([A-Z])", " $1")
                        ' Only the exact value "1" means the record exists. Any other value is
                        ' written with the No label in front.
                        If objFilter.Values = "1" Then
                            strResult &= s
                        Else
                            strResult = strResult & My.Resources.DisplayResources.No & " " & s
                        End If

                    Case "NoteText"
                        ' Exclude chooses between the "contains" and "does not contain" wording,
                        ' and the searched text is encoded and shown in single quotes.
                        If Not objFilter.Exclude Then 'Contains' (not excluding)
                            strResult &= My.Resources.DisplayResources.NotesTextContains & " '" & FormatFilterText(objFilter.Values, textOnly) & "'"
                        Else
                            strResult &= My.Resources.DisplayResources.NotesTextDoesNotContain & " '" & FormatFilterText(objFilter.Values, textOnly) & "'"
                        End If

                    Case "RequisitionNumber"
                        strResult &= "Req. no. is " & FormatFilterText(objFilter.Values, textOnly)

                End Select
            Next

            ' Sorts are described only when the tab has any. In text mode the inner block is
            ' skipped, so the plain sentence never mentions sorting.
            If objUserView.HomepageTab.HomepageTabSorts.Count > 0 Then
                If Not textOnly Then
                    strResult = strResult & "<li>Sorted by "
                    ' Sorts are written in SortIndex order and matched on the upper-cased field
                    ' name. A field that matches no case still gets its direction text, but with
                    ' no label in front.
                    For Each objSort In objUserView.HomepageTab.HomepageTabSorts.OrderBy(Function(o) o.SortIndex)

                        Select Case objSort.FieldToSort.ToUpper
                            Case "ACTIVITYID"
                                strResult &= My.Resources.DisplayResources.Activity
                            Case "TICKETNUMBER"
                                strResult &= My.Resources.DisplayResources.TicketNo
                            Case "REQUESTED"
                                strResult = strResult & My.Resources.DisplayResources.RequestedDateTime
                            Case "STARTED"
                                strResult = strResult & My.Resources.DisplayResources.Started & " " & My.Resources.DisplayResources._DateTime
                            Case "COMPLETED"
                                strResult = strResult & My.Resources.DisplayResources.Completed & " " & My.Resources.DisplayResources._DateTime
                            Case "COLLECTED"
                                strResult = strResult & My.Resources.DisplayResources.Collected & " " & My.Resources.DisplayResources._DateTime
                            Case "DELIVERED"
                                strResult = strResult & My.Resources.DisplayResources.Delivered & " " & My.Resources.DisplayResources._DateTime
                            Case "CANCELLED"
                                strResult = strResult & My.Resources.DisplayResources.Cancelled & " " & My.Resources.DisplayResources._DateTime
                            Case "BAGGED"
                                strResult = strResult & My.Resources.DisplayResources.Bagged & " " & My.Resources.DisplayResources._DateTime
                            Case "TARGETCOMPLETIONTIME"
                                strResult &= My.Resources.DisplayResources.TargetTimes
                            Case "TARGETDELIVERYTIME"
                                strResult &= My.Resources.DisplayResources.TargetDeliveryTime
                            Case "BAGID"
                                strResult &= My.Resources.DisplayResources.Bag
                            Case "DISPENSARYID"
                                strResult &= My.Resources.DisplayResources.Dispensary
                            Case "PRINTERID"
                                strResult &= My.Resources.DisplayResources.Printer
                            Case "CURRENTWARDID"
                                strResult &= My.Resources.DisplayResources.CurrentWard
                            Case "PRESCRIPTIONTYPEID"
                                strResult &= My.Resources.DisplayResources.Type
                            Case "PTSUSERID"
                                strResult &= My.Resources.DisplayResources.BookedinBy
                            Case "PERCENTOFTARGET"
                                strResult &= My.Resources.DisplayResources.PercentageOfTarget
                            Case "PERCENTOFDELIVERYTARGET"
                                strResult &= My.Resources.DisplayResources.PercentageOfDeliveryTarget
                            Case "STATUS"
                                strResult = strResult & My.Resources.DisplayResources.Status
                            Case "RAGSTATUS"
                                strResult = strResult & My.Resources.DisplayResources.RAGStatus
                            Case "STARTEDBY", "COMPLETEDBY", "COLLECTEDBY", "DELIVEREDBY", "CANCELLEDBY"
                                ' "StartedBy" becomes "Started by ". Replace is case-sensitive, so
                                ' only a field spelled with "By" has it removed.
                                strResult = strResult & objSort.FieldToSort.Replace("By", "") & " by "
                            Case "PATIENTFAMILYNAME"
                                strResult &= My.Resources.DisplayResources.FamilyName
                            Case "REPEATDATE"
                                strResult &= My.Resources.DisplayResources.RepeatDate
                        End Select
                        ' Only the exact string "ASC" reads as ascending; any other value,
                        ' including lower-case "asc" or an empty value, reads as descending.
                        If objSort.SortDirection = "ASC" Then
                            strResult &= " in ascending order, "
                        Else
                            strResult &= " in descending order, "
                        End If
                    Next

                End If

                ' This trims the ", " left after the last sort direction.
                If strResult.EndsWith(", ") Then
                    strResult = Left(strResult, Len(strResult) - 2)
                End If
                If Not textOnly Then
                    strResult &= "</li>"
                End If

            End If

            ' HTML mode closes the ordered list, and text mode ends the sentence with a period.
            If Not textOnly Then
                strResult = strResult & "</ol>"
            Else
                strResult = strResult & "."
            End If
            Return strResult
        End If
    End Function

    ''' <summary>
    ''' Returns the value unchanged in text mode and HTML-encoded otherwise. Only values passed
    ''' through here are encoded; lookup descriptions and resource labels elsewhere in the method
    ''' are appended as they are.
    ''' </summary>
    Private Shared Function FormatFilterText(ByVal value As String, ByVal textOnly As Boolean) As String
        If textOnly Then Return value
        Return System.Net.WebUtility.HtmlEncode(value)
    End Function

End Class
