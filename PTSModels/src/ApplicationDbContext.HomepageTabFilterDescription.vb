' Turns the saved filters and sorts of one homepage tab into a readable description, either as an
' HTML breadcrumb list or as plain text. GetHomepageTabFilterDescription loads the tab and walks
' its filters in FilterGroup order. For each filter's FieldToFilter it picks a label from
' DisplayResources or app settings, then resolves the comma-separated Values into names by
' querying the context's sets and passing each through FormatFilterText. Relative date
' placeholders such as {TODAY:-7} become concrete ranges, and in HTML mode the tab's sorts are
' appended before the list is closed.
Imports System.Data.Entity.Core.Objects
Imports System.Text.RegularExpressions
Imports System.Web
Imports Microsoft.AspNet.Identity.EntityFramework
Imports PTSModels.PTSHelpers

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' The description is built by appending to one string. Each branch below must leave returnText
    ''' tidy, and the usual pattern is to add every value followed by ', ' and then cut the last two
    ''' characters. When textOnly is True no tags are written, and the result ends with a full stop
    ''' instead of a closed list.
    ''' </summary>
    Function GetHomepageTabFilterDescription(homepageTabID As Integer, Optional textOnly As Boolean = False) As String
        'Expects a list of filters for a specific tab
        'N.B. mimics code in PrescriptionDbContext.FilterHomepageList
        'Must ensure that the names used here are consistent with code there

        Dim returnText As String = ""
        ' A tab whose HomepageTabID is 0 is treated as not found. The caller then gets an empty
        ' string with no markup at all, not even an empty list.
        Dim hpt As HomepageTab = GetHomepageTab(homepageTabID)
        If hpt.HomepageTabID = 0 Then
            Return ""
        Else

            If Not textOnly Then
                ' The inline style removes the list's left padding and its top and bottom margins.
                returnText = "<ol class='breadcrumb' style='padding-left:0px;margin-top:0px;margin-bottom:0px;'>"
            End If

            ' lastFilterGroup starts at 0 so that the first filter seen counts as the start of a
            ' new group and opens the first list item.
            Dim lastFilterGroup As Integer = 0
            Dim filterGroup As Integer = 1

            ' The last OrderBy sets the primary order, so filters that share a FilterGroup arrive
            ' next to each other. The grouping test below depends on that, because a group that
            ' turned up again later would be opened as a separate item.
            For Each filter As HomepageTabFilter In hpt.HomepageTabFilters.OrderBy(Function(a) a.HomepageTabFilterID).OrderBy(Function(b) b.FilterGroup)

                filterGroup = filter.FilterGroup

                ' A change of group starts a new breadcrumb item, closing the previous one after
                ' the first group. Another filter in the same group is joined with a lowercase
                ' 'and'. For example, groups 1, 1, 2 in HTML give '<li>A and B</li><li>C'. In text
                ' mode each new group gets only a leading space, so the text itself starts with a
                ' space.
                If filterGroup <> lastFilterGroup Then
                    If lastFilterGroup = 0 Then
                        If Not textOnly Then
                            returnText &= "<li>"
                        Else
                            returnText &= " "
                        End If
                    Else
                        If Not textOnly Then
                            returnText &= "</li><li>"
                        Else
                            returnText &= " "
                        End If
                    End If
                    lastFilterGroup = filterGroup

                Else
                    returnText &= " " & My.Resources.DisplayResources._And.ToLower & " "
                End If

                ' Each case appends a label and the filter's Values rendered for display. Values
                ' holds one or more comma-separated entries, and the ID-based cases look each
                ' entry up in the matching set to show its description. A field name not listed
                ' here adds nothing beyond the separator or 'and' already written above.
                Select Case filter.FieldToFilter
                    Case "PatientID"
                        ' The CDPATID setting decides whether a PatientID filter is labelled with
                        ' the local or the national identifier name. Any value other than exactly
                        ' LOCAL uses the national one.
                        If GetAppSetting("CDPATID") = "LOCAL" Then
                            returnText &= GetAppSetting("LOCALID") & " is " + FormatFilterText(filter.Values, textOnly)
                        Else
                            returnText &= GetAppSetting("NATIONALID") & " is " + FormatFilterText(filter.Values, textOnly)
                        End If

                    Case "PatientLocalId"
                        returnText &= GetAppSetting("LOCALID") & " is " & FormatFilterText(filter.Values, textOnly)
                    Case "PatientNationalId"
                        returnText &= GetAppSetting("NATIONALID") & " is " & FormatFilterText(filter.Values, textOnly)
                    Case "PatientName"
                        returnText &= My.Resources.DisplayResources.Patient & " is " & FormatFilterText(filter.Values, textOnly)
                    Case "Supplier"
                        returnText &= "Supplier is " & FormatFilterText(filter.Values, textOnly)

                    Case "TransactionType"
                        returnText &= My.Resources.DisplayResources.Type & " is "
                        ' Each entry is converted implicitly to the TypeOfTransaction enum, which
                        ' goes through a numeric conversion, so entries are expected to be the
                        ' enum's numeric values. GetDisplayName1 then supplies the readable name
                        ' for each.
                        Dim tranTypes() As String = Split(filter.Values, ",")
                        For tt = 0 To tranTypes.Length - 1
                            Dim tranTypeName As WardStockTransaction.TypeOfTransaction = tranTypes(tt)
                            returnText &= GetDisplayName1(tranTypeName) & ", "
                        Next
                        ' This removes the ', ' left after the last transaction type. The same
                        ' trim ends every list-building case below.
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)

                    Case "Status"
                        returnText &= My.Resources.DisplayResources.Status & " "

                        Dim statuses() As String = Split(filter.Values, ",")
                        For f = 0 To statuses.Length - 1
                            ' Each entry is converted to PrescriptionStatus in the same numeric
                            ' way. A status with no Case below adds nothing, so only recognised
                            ' statuses appear, separated by ', '.
                            Select Case CType(statuses(f), Prescription.PrescriptionStatus)
                                Case Prescription.PrescriptionStatus.Pending
                                    returnText &= My.Resources.DisplayResources.Pending & ", "

                                Case Prescription.PrescriptionStatus.Incomplete
                                    returnText &= My.Resources.DisplayResources.Incomplete & ", "

                                Case Prescription.PrescriptionStatus.Suspended
                                    returnText &= My.Resources.DisplayResources.Suspended & ", "

                                Case Prescription.PrescriptionStatus.Complete
                                    returnText &= My.Resources.DisplayResources.Completed & ", "
                                Case Prescription.PrescriptionStatus.WaitingForCollection
                                    returnText &= My.Resources.DisplayResources.WaitingForCollection & ", "
                                Case Prescription.PrescriptionStatus.Collected
                                    returnText &= My.Resources.DisplayResources.Collected & ", "
                                Case Prescription.PrescriptionStatus.WaitingForDelivery
                                    returnText &= My.Resources.DisplayResources.WaitingForDelivery & ", "
                                Case Prescription.PrescriptionStatus.Delivered
                                    returnText &= My.Resources.DisplayResources.Delivered & ", "
                                Case Prescription.PrescriptionStatus.Cancelled
                                    returnText &= My.Resources.DisplayResources.Cancelled & ", "


                            End Select
                        Next
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)

                    Case "DrugId"
                        ' Drug IDs are compared as strings. An ID with no matching drug passes
                        ' Nothing from FirstOrDefault into FormatFilterText.
                        Dim drugIds() As String = Split(filter.Values, ",")
                        returnText &= My.Resources.DisplayResources.Drugs & ": "
                        For d = 0 To drugIds.Length - 1
                            Dim d1 As String = drugIds(d)
                            returnText &= FormatFilterText(Drugs.Where(Function(dr) dr.DrugID = d1).Select(Function(dr) dr.Description).FirstOrDefault, textOnly) & ", "
                        Next
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)

                    Case "SuspendDuration"
                        ' Duration filters expect at least two comma-separated parts, shown in
                        ' order after the label. data(0) and data(1) are indexed directly, so a
                        ' value with fewer parts raises an index error.
                        Dim data() As String = Split(filter.Values, ",")
                        returnText &= My.Resources.DisplayResources.SuspendDuration & " " & FormatFilterText(data(0), textOnly) & " " & FormatFilterText(data(1).ToString, textOnly) & ", "
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)

                    ' This uses the same two-part layout as SuspendDuration, and only the label
                    ' differs. The same holds for the three duration cases that follow.
                    Case "DurationReqestedToStart"
                        Dim data() As String = Split(filter.Values, ",")
                        returnText &= My.Resources.DisplayResources.DurationReqestedToStart & " " & FormatFilterText(data(0), textOnly) & " " & FormatFilterText(data(1).ToString, textOnly) & ", "
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)
                    Case "DurationStartToCompletion"
                        Dim data() As String = Split(filter.Values, ",")
                        returnText &= My.Resources.DisplayResources.DurationStartToCompletion & " " & FormatFilterText(data(0), textOnly) & " " & FormatFilterText(data(1).ToString, textOnly) & ", "
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)
                    Case "DurationCompletionToCollection"
                        Dim data() As String = Split(filter.Values, ",")
                        returnText &= My.Resources.DisplayResources.DurationCompletionToCollection & " " & FormatFilterText(data(0), textOnly) & " " & FormatFilterText(data(1).ToString, textOnly) & ", "
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)
                    Case "DurationCollectionToDelivery"
                        Dim data() As String = Split(filter.Values, ",")
                        returnText &= My.Resources.DisplayResources.DurationCollectionToDelivery & " " & FormatFilterText(data(0), textOnly) & " " & FormatFilterText(data(1).ToString, textOnly) & ", "
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)
                    Case "RAGStatus"
                        Dim statuses() As String = Split(filter.Values, ",")
                        returnText &= My.Resources.DisplayResources.RAGStatus & " "
                        ' Only the lowercase entries red, amber and green are recognised. The
                        ' match is case-sensitive, and any other entry is skipped without adding
                        ' text.
                        For Each status In statuses
                            Select Case status
                                Case "red"
                                    returnText &= My.Resources.DisplayResources.Red & ", "
                                Case "amber"
                                    returnText &= My.Resources.DisplayResources.Amber & ", "
                                Case "green"
                                    returnText &= My.Resources.DisplayResources.Green & ", "
                            End Select
                        Next
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)

                    Case "PrescriptionId", "TicketNumber"
                        ' IIf evaluates both label expressions and keeps the one for this field.
                        ' In either case the whole Values string is shown unsplit.
                        returnText += IIf(filter.FieldToFilter = "PrescriptionId", My.Resources.DisplayResources.PrescriptionID & " ", My.Resources.DisplayResources.TicketNo & " ") + FormatFilterText(filter.Values, textOnly)

                    Case "BagId" 'value(s) will be strings of bag IDs, separated by commas
                        Dim bagIds() As String = Split(filter.Values, ",")
                        For b = 0 To bagIds.Length - 1
                            ' The entry is converted to Integer before the Try, so a non-numeric
                            ' bag ID is not covered by the Catch below.
                            Dim b1 As Integer = bagIds(b)
                            Try
                                ' When no bag matches, FirstOrDefault gives Nothing and reading
                                ' its Wards throws, which the Catch turns into an 'Unknown Bag ID'
                                ' marker. For '4,9' with only bag 4 present, the text is bag 4's
                                ' ward names and description, then ', **Unknown Bag ID 9 **'.
                                Dim thisBag As Bag = Bags.Where(Function(bg) bg.BagID = b1).FirstOrDefault
                                returnText &= FormatFilterText(String.Join(", ", thisBag.Wards.Select(Function(w) w.Description)), textOnly) & " " & FormatFilterText(thisBag.Description, textOnly) & ", "
                            Catch ex As Exception
                                returnText &= "**Unknown Bag ID " & b1.ToString & " **, "
                            End Try
                        Next
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)

                    Case "PrinterId"
                        Dim printerIds() As String = Split(filter.Values, ",")
                        For b = 0 To printerIds.Length - 1
                            ' Printer IDs are converted to Integer before the lookup, and no label
                            ' is written ahead of the printer names.
                            Dim b1 As Integer = printerIds(b)
                            returnText &= FormatFilterText(Printers.Where(Function(p) p.PrinterID = b1).Select(Function(p) p.Description).FirstOrDefault, textOnly) & ", "
                        Next
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)

                    Case "CurrentWardGroupId"
                        returnText &= My.Resources.DisplayResources.WardGroup & " is "
                        Dim wg() As String = Split(filter.Values, ",")
                        For w = 0 To wg.Length - 1
                            Dim w1 As String = wg(w)
                            ' Ward group IDs are kept as strings for the comparison, and each
                            ' resolved description is joined with ', '.
                            returnText &= FormatFilterText(WardGroups.Where(Function(wards) wards.WardGroupID = w1).Select(Function(wards) wards.Description).FirstOrDefault, textOnly) & ", "
                        Next
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)

                    Case "OriginatingWardId", "CurrentWardId", "WardId"
                        ' Only OriginatingWardId gets its own label. CurrentWardId and WardId are
                        ' both described as the current ward.
                        returnText += IIf(filter.FieldToFilter = "OriginatingWardId", My.Resources.DisplayResources.OriginatingWard, My.Resources.DisplayResources.CurrentWard) & " is "
                        Dim wg() As String = Split(filter.Values, ",")
                        For w = 0 To wg.Length - 1
                            Dim w1 As String = wg(w)
                            ' The {DEFAULT} placeholder is matched case-insensitively here and
                            ' shown as the default ward text instead of being looked up.
                            If w1.ToUpper = "{DEFAULT}" Then
                                returnText &= My.Resources.DisplayResources.DefaultWard & ", "
                            Else
                                returnText &= FormatFilterText(Wards.Where(Function(ward) ward.WardID = w1).Select(Function(ward) ward.Description).FirstOrDefault, textOnly) & ", "
                            End If
                        Next
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)

                    Case "PrescriptionTypeId"
                        ' Prescription type IDs are converted to Integer, and the type
                        ' descriptions are listed with no label in front.
                        Dim wg() As String = Split(filter.Values, ",")
                        For w = 0 To wg.Length - 1
                            Dim w1 As Integer = wg(w)
                            returnText &= FormatFilterText(PrescriptionTypes.Where(Function(p) p.PrescriptionTypeID = w1).Select(Function(pt) pt.Description).FirstOrDefault, textOnly) & ", "
                        Next
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)

                    Case "StartedBy", "CompletedBy", "CollectedBy", "DeliveredBy", "CancelledBy", "InstigatorID", "WitnessID"
                        ' The label is made from the field name itself: 'StartedBy' becomes
                        ' 'Started by ', 'InstigatorID' becomes 'Instigator ' and 'WitnessID'
                        ' becomes 'Witness '. Both Replace calls are case-sensitive.
                        returnText &= filter.FieldToFilter.Replace("By", " by ").Replace("ID", " ")

                        Dim userIds() As String = Split(filter.Values, ",")
                        For u = 0 To userIds.Length - 1
                            Dim u1 As String = userIds(u)
                            ' The {CURRENT} placeholder is shown with the Current and User
                            ' resource texts instead of a looked-up name. The match is exact and
                            ' case-sensitive.
                            If u1 = "{CURRENT}" Then
                                returnText &= My.Resources.DisplayResources.Current & " " & My.Resources.DisplayResources.User & ", "
                            Else
                                returnText &= FormatFilterText(Users.Where(Function(us) us.Id = u1).Select(Function(us) us.Name).FirstOrDefault, textOnly) & ", "
                            End If
                        Next
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)

                    Case "PTSUserId"
                        ' Unlike the cases above, PTSUserId has no placeholder handling, so every
                        ' entry is looked up as a user Id.
                        returnText &= "User is "
                        Dim userIds() As String = Split(filter.Values, ",")
                        For u = 0 To userIds.Length - 1
                            Dim u1 As String = userIds(u)
                            returnText &= FormatFilterText(Users.Where(Function(us) us.Id = u1).Select(Function(us) us.Name).FirstOrDefault, textOnly) & ", "
                        Next
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)

                    Case "DispensaryId", "PTSUserDispensaryId"
                        ' Here {DEFAULT} must match exactly in upper case, unlike the ward case,
                        ' which upper-cases the entry first.
                        Dim disps() As String = Split(filter.Values, ",")
                        For d = 0 To disps.Length - 1
                            Dim d1 As String = disps(d)
                            If d1 = "{DEFAULT}" Then
                                returnText &= My.Resources.DisplayResources.DefaultDispensary & ", "
                            Else
                                returnText &= FormatFilterText(Dispensaries.Where(Function(dispensary) dispensary.DispensaryID = d1).Select(Function(dispensary) dispensary.Description).FirstOrDefault, textOnly) & ", "
                            End If
                        Next
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)

                    Case "JobRoleIdUI", "PTSUserJobRoleId"
                        ' Job role IDs are compared as strings, and the role descriptions are
                        ' listed with no label in front.
                        Dim roles() As String = Split(filter.Values, ",")
                        For r = 0 To roles.Length - 1
                            Dim r1 As String = roles(r)
                            returnText &= FormatFilterText(JobRoles.Where(Function(dispensary) dispensary.JobRoleID = r1).Select(Function(dispensary) dispensary.Description).FirstOrDefault, textOnly) & ", "
                        Next
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)

                    Case "ActivityId"
                        Dim activityEntries() As String = Split(filter.Values, ",")
                        Dim waitingForThisActivity As Integer = 0
                        For a = 0 To activityEntries.Length - 1
                            ' Each entry is either 'activityId' or 'activityId:flag'. A missing
                            ' flag makes activityParts(1) throw, and the Catch sets the flag to 0.
                            ' A flag of 1 prefixes the activity with the WaitingFor text, so
                            ' '7:1,8' gives WaitingFor plus activity 7's description, then ', '
                            ' and activity 8's description.
                            Dim activityParts() As String = activityEntries(a).Split(":")
                            Dim a1 As Integer = activityParts(0)
                            Try
                                waitingForThisActivity = activityParts(1)
                            Catch ex As Exception
                                waitingForThisActivity = 0
                            End Try
                            ' When no activity has that ID, the null-conditional reads below pass
                            ' Nothing to FormatFilterText instead of throwing.
                            Dim thisActivity As Activity = Activities.Where(Function(act) act.ActivityID = a1).FirstOrDefault

                            returnText += IIf(waitingForThisActivity = 1, My.Resources.DisplayResources.WaitingFor & " " & FormatFilterText(thisActivity?.Description, textOnly), FormatFilterText(thisActivity?.Description, textOnly)) & ", "
                        Next
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)


                    Case "NoteId", "ErrorId", "SuspensionId", "CancellationId", "SystemNoteId", "CollectionId", "DeliveryId"
                        Dim noteIds() As String = Split(filter.Values, ",")
                        For n = 0 To noteIds.Length - 1
                            Dim n1 As String = noteIds(n)
                            ' Exclude puts the Excluding text before every note in the list, not
                            ' just the first one.
                            If filter.Exclude Then
                                returnText &= My.Resources.DisplayResources.Excluding & " " & FormatFilterText(Notes.Where(Function(nt) nt.NoteID = n1).Select(Function(nt) nt.AbbreviatedText).FirstOrDefault, textOnly) & ", "
                            Else
                                returnText &= FormatFilterText(Notes.Where(Function(nt) nt.NoteID = n1).Select(Function(nt) nt.AbbreviatedText).FirstOrDefault, textOnly) & ", "
                            End If
                        Next
                        If returnText.EndsWith(", ") Then returnText = Left(returnText, Len(returnText) - 2)

                    Case "Requested", "Started", "Completed", "Collected", "Delivered", "Cancelled", "Bagged", "TargetCompletionTime", "TargetDeliveryTime", "ErrorRecordedDate", "CancellationRecordedDate", "SuspensionRecordedDate", "OtherNoteRecordedDate", "SystemNoteRecordedDate", "CollectionNoteRecordedDate", "DeliveryNoteRecordedDate", "TransactionDate", "RepeatDate"
                        ' The label comes from the field name through CamelCaseConverter. The
                        ' value holds one or two comma-separated entries, each either a literal
                        ' date or a {TOKEN} or {TOKEN:offset} placeholder resolved against the
                        ' current date.
                        returnText += PTSHelpers.CamelCaseConverter(filter.FieldToFilter) & " "

                        Dim dateValues() As String = Split(filter.Values, ",")
                        Dim firstDate As String = Nothing
                        Dim secondDate As String = Nothing
                        Dim offset As Integer = 0
                        Dim dtFilterFrom As DateTime
                        Dim dtFilterTo As DateTime

                        firstDate = dateValues(0)
                        If dateValues.Length > 1 Then
                            secondDate = dateValues(1)
                        End If

                        'Build string from first date if search between dates (or before/after)
                        If firstDate.Contains("{") Then
                            ' For '{TODAY:-7}', the part after the colon is '-7}'. The brace is
                            ' stripped and the rest is converted to Integer, and a non-numeric
                            ' offset falls back to 0. The unit depends on the token: days for
                            ' TODAY, weeks for THISWEEK, then months, years, and minutes for NOW.
                            If firstDate.Contains(":") Then
                                Try
                                    offset = firstDate.Split(":")(1).Replace("}", "")
                                Catch ex As Exception
                                    offset = 0
                                End Try
                            Else
                                offset = 0
                            End If
                            ' The token name is the text before any colon with the braces removed,
                            ' so '{TODAY:-7}' and '{TODAY}' both select TODAY. Names must be in
                            ' upper case to match.
                            Select Case firstDate.Split(":")(0).Replace("{", "").Replace("}", "")
                                Case "TODAY"
                                    ' A lone negative TODAY offset gets {TODAY} as its end, so
                                    ' '{TODAY:-7}' on its own reads as between seven days ago and
                                    ' today 23:59:59. A lone '{TODAY}' keeps no end and is shown
                                    ' as 'on' today's date.
                                    dtFilterFrom = Today.AddDays(offset)
                                    'backward compatibility
                                    If IsNothing(secondDate) And offset < 0 Then
                                        secondDate = "{TODAY}"
                                    End If

                                Case "THISWEEK"
                                    ' DayOfWeek counts Sunday as 0, so it is shifted to make
                                    ' Monday 0 and this steps back to Monday of the current
                                    ' week; on a Wednesday (3) it subtracts 2 days. Each week
                                    ' of offset then moves the start by 7 days, so
                                    ' {THISWEEK:-1} starts on the previous Monday.
                                    dtFilterFrom = Today.AddDays(0 - ((CInt(Today.DayOfWeek) + 6) Mod 7))
                                    dtFilterFrom = dtFilterFrom.AddDays(7 * offset)
                                    'backward compatibility
                                    If IsNothing(secondDate) Then
                                        ' A lone THISWEEK, THISMONTH or THISYEAR token gets the
                                        ' current period as its end, with offset 0. So
                                        ' '{THISMONTH:-2}' alone spans from the first day of the
                                        ' month two months back to the last day of the current
                                        ' month, not just that earlier month.
                                        secondDate = "{THISWEEK}"
                                    End If

                                Case "THISMONTH"
                                    dtFilterFrom = New Date(Today.Year, Today.Month, 1)
                                    dtFilterFrom = dtFilterFrom.AddMonths(offset)
                                    'backward compatibility
                                    If IsNothing(secondDate) Then
                                        secondDate = "{THISMONTH}"
                                    End If

                                Case "THISYEAR"
                                    dtFilterFrom = New Date(Today.Year, 1, 1)
                                    dtFilterFrom = dtFilterFrom.AddYears(offset)
                                    'backward compatibility
                                    If IsNothing(secondDate) Then
                                        secondDate = "{THISYEAR}"
                                    End If

                                Case "NOW"
                                    ' NOW offsets are in minutes and keep the time of day. A lone
                                    ' NOW token gets {NOW} as its end, so '{NOW:-60}' covers the
                                    ' hour up to the moment of the call.
                                    dtFilterFrom = DateTime.Now.AddMinutes(offset)
                                    If IsNothing(secondDate) Then
                                        secondDate = "{NOW}"
                                    End If

                            End Select

                        Else
                            Try
                                ' A literal date is parsed with CDate, which follows the current
                                ' culture. Text that cannot be parsed is shown as the current date
                                ' and time.
                                dtFilterFrom = CDate(firstDate)
                            Catch ex As Exception
                                dtFilterFrom = DateTime.Now
                            End Try
                        End If

                        'Build string from second date if searching between dates (or after)
                        If Not IsNothing(secondDate) Then
                            If secondDate.Contains("{") Then
                                If secondDate.Contains(":") Then
                                    Try
                                        ' offset still holds the first date's value, so it is
                                        ' reset here to the second placeholder's own offset, or to
                                        ' 0.
                                        offset = secondDate.Split(":")(1).Replace("}", "")
                                    Catch ex As Exception
                                        offset = 0
                                    End Try
                                Else
                                    offset = 0
                                End If
                                Select Case secondDate.Split(":")(0).Replace("{", "").Replace("}", "")
                                    Case "TODAY"
                                        dtFilterTo = Today.AddDays(offset)

                                    Case "THISWEEK"
                                        ' The end of a THISWEEK range is counted from Monday
                                        ' of the current week, not from dtFilterFrom. With
                                        ' offset 0 this is Monday + 6 days, i.e. Sunday, shown
                                        ' with 23:59:59.
                                        dtFilterTo = Today.AddDays(0 - ((CInt(Today.DayOfWeek) + 6) Mod 7))
                                        dtFilterTo = dtFilterTo.AddDays(7 * offset + 6)

                                    Case "THISMONTH"
                                        dtFilterTo = New Date(Today.Year, Today.Month, 1)
                                        ' Moving to the first day of the month after the target
                                        ' month and stepping back one day gives the target month's
                                        ' last day, whatever its length. Offset 0 gives the last
                                        ' day of the current month, and offset -1 the last day of
                                        ' the previous month.
                                        dtFilterTo = dtFilterTo.AddMonths(offset + 1)
                                        dtFilterTo = dtFilterTo.AddDays(-1)

                                    Case "THISYEAR"
                                        dtFilterTo = New Date(Today.Year, 1, 1)
                                        ' This uses the same step-back approach for years: offset
                                        ' 0 lands on the last day of the current year.
                                        dtFilterTo = dtFilterTo.AddYears(offset + 1)
                                        dtFilterTo = dtFilterTo.AddDays(-1)

                                    Case "NOW"
                                        dtFilterTo = DateTime.Now.AddMinutes(offset)

                                End Select
                            Else
                                Try
                                    ' A second literal date that cannot be parsed also becomes the
                                    ' current date and time.
                                    dtFilterTo = CDate(secondDate)
                                Catch ex As Exception
                                    dtFilterTo = DateTime.Now
                                End Try
                            End If

                            ' Only the first value decides the format. A NOW start shows both ends
                            ' with hours and minutes, while any other start shows dates only and
                            ' appends a fixed 23:59:59 after the end date.
                            If firstDate.Split(":")(0).Replace("{", "").Replace("}", "") = "NOW" Then
                                returnText &= My.Resources.DisplayResources.Between & " " & dtFilterFrom.ToString("dd/MM/yyyy HH:mm") & " " & My.Resources.DisplayResources._And.ToLower & " " & dtFilterTo.ToString("dd/MM/yyyy HH:mm")
                            Else
                                returnText &= My.Resources.DisplayResources.Between & " " & dtFilterFrom.ToString("dd/MM/yyyy") & " " & My.Resources.DisplayResources._And.ToLower & " " & dtFilterTo.ToString("dd/MM/yyyy") & " 23:59:59"
                            End If
                        Else
                            ' With no second value the filter reads as a single day, using only
                            ' the date part of the first value.
                            returnText &= "on " & dtFilterFrom.ToString("dd/MM/yyyy")
                        End If

                    Case "PercentOfTarget"
                        ' Values is shown as it is with a percent sign added, so it is expected to
                        ' be a bare number.
                        returnText &= My.Resources.DisplayResources.PercentageOfTarget & " " & FormatFilterText(filter.Values, textOnly) & "%"

                    Case "PercentOfDeliveryTarget"
                        returnText &= My.Resources.DisplayResources.PercentageOfDeliveryTarget & " " & FormatFilterText(filter.Values, textOnly) & "%"

                    Case "ErrorRecorded",
                          "CancellationRecorded",
                          "SuspensionRecorded",
                          "SystemNoteRecorded",
                          "OtherNoteRecorded",
                          "CollectionNoteRecorded",
                          "DeliveryNoteRecorded"

                        ' The regex puts a space before every capital letter, so 'ErrorRecorded'
                        ' becomes ' Error Recorded' with a leading space. A Values of exactly '1'
                        ' shows the field as present, and any other value puts the No text in
                        ' front.
                        Dim thisField As String = Regex.Replace(filter.FieldToFilter, "([A-Z])", " $1")
                        If filter.Values = "1" Then
                            returnText &= thisField
                        Else
                            returnText &= My.Resources.DisplayResources.No & " " & thisField
                        End If

                    Case "NoteText"
                        ' Exclude switches to the does-not-contain wording, and the search text is
                        ' wrapped in single quotes after FormatFilterText.
                        If Not filter.Exclude Then
                            returnText &= My.Resources.DisplayResources.NotesTextContains & " '" & FormatFilterText(filter.Values, textOnly) & "'"
                        Else
                            returnText &= My.Resources.DisplayResources.NotesTextDoesNotContain & " '" & FormatFilterText(filter.Values, textOnly) & "'"
                        End If
                    Case "RequisitionNumber"
                        returnText &= "Req. no. is " & FormatFilterText(filter.Values, textOnly)

                End Select
            Next

            ' Count is used as a Boolean, so any sort at all enters this block. The sort wording
            ' is built only in HTML mode, and text-only output skips the sorts apart from the trim
            ' below.
            If hpt.HomepageTabSorts.Count Then
                If Not textOnly Then
                    returnText &= "<li>Sorted by "
                    ' Sorts are listed in SortIndex order, each as a field label, its direction
                    ' and ', '. Field names are compared after ToUpper, so the stored casing does
                    ' not matter, and an unrecognised field adds only the direction words.
                    For Each sort As HomepageTabSort In hpt.HomepageTabSorts.OrderBy(Function(o) o.SortIndex)
                        Select Case sort.FieldToSort.ToUpper
                            Case "ACTIVITYID"
                                returnText &= My.Resources.DisplayResources.Activity
                            Case "TICKETNUMBER"
                                returnText &= My.Resources.DisplayResources.TicketNo
                            Case "REQUESTED"
                                returnText &= My.Resources.DisplayResources.RequestedDateTime
                            Case "STARTED"
                                returnText &= My.Resources.DisplayResources.Started & " " & My.Resources.DisplayResources._DateTime
                            Case "COMPLETED"
                                returnText &= My.Resources.DisplayResources.Completed & " " & My.Resources.DisplayResources._DateTime
                            Case "COLLECTED"
                                returnText &= My.Resources.DisplayResources.Collected & " " & My.Resources.DisplayResources._DateTime
                            Case "DELIVERED"
                                returnText &= My.Resources.DisplayResources.Delivered & " " & My.Resources.DisplayResources._DateTime
                            Case "CANCELLED"
                                returnText &= My.Resources.DisplayResources.Cancelled & " " & My.Resources.DisplayResources._DateTime
                            Case "BAGGED"
                                returnText &= My.Resources.DisplayResources.Bagged & " " & My.Resources.DisplayResources._DateTime
                            Case "TARGETCOMPLETIONTIME"
                                returnText &= My.Resources.DisplayResources.TargetTimes
                            Case "TARGETDELIVERYTIME"
                                returnText &= My.Resources.DisplayResources.TargetDeliveryTime
                            Case "BAGID"
                                returnText &= My.Resources.DisplayResources.Bag
                            Case "DISPENSARYID"
                                returnText &= My.Resources.DisplayResources.Dispensary
                            Case "PRINTERID"
                                returnText &= My.Resources.DisplayResources.Printer
                            Case "CURRENTWARDID"
                                returnText &= My.Resources.DisplayResources.CurrentWard
                            Case "PRESCRIPTIONTYPEID"
                                returnText &= My.Resources.DisplayResources.Type
                            Case "PTSUSERID"
                                returnText &= My.Resources.DisplayResources.BookedinBy
                            Case "PERCENTOFTARGET"
                                returnText &= My.Resources.DisplayResources.PercentageOfTarget
                            Case "PERCENTOFDELIVERYTARGET"
                                returnText &= My.Resources.DisplayResources.PercentageOfDeliveryTarget
                            Case "STATUS"
                                returnText &= My.Resources.DisplayResources.Status
                            Case "RAGSTATUS"
                                returnText &= My.Resources.DisplayResources.RAGStatus
                            Case "STARTEDBY", "COMPLETEDBY", "COLLECTEDBY", "DELIVEREDBY", "CANCELLEDBY"
                                ' The stored field name is used here, so 'StartedBy' becomes
                                ' 'Started by'. Replace is case-sensitive and removes only 'By'
                                ' written with that casing.
                                returnText &= sort.FieldToSort.Replace("By", "") & " by "
                            Case "PATIENTFAMILYNAME"
                                returnText &= My.Resources.DisplayResources.FamilyName
                            Case "REPEATDATE"
                                returnText &= My.Resources.DisplayResources.RepeatDate


                        End Select
                        Select Case sort.SortDirection
                            ' Only the exact string ASC counts as ascending. Any other value,
                            ' including an empty one, is described as descending.
                            Case "ASC"
                                returnText &= " in ascending order, "
                            Case Else
                                returnText &= " in descending order, "
                        End Select
                    Next
                End If
                ' This removes the ', ' written after the last sort.
                If returnText.EndsWith(", ") Then
                    returnText = Left(returnText, Len(returnText) - 2)
                End If

                If Not textOnly Then
                    returnText &= "</li>"
                End If
            End If

            ' HTML output ends by closing the ordered list, and text output ends with a full stop
            ' instead.
            If Not textOnly Then
                returnText &= "</ol>"
            Else
                returnText &= "."
            End If

            Return returnText
        End If
    End Function


End Class
