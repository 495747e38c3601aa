' Extends the Entity Framework identity context with message and bag queries. GetMessagesForUser
' loads active status-screen messages of one type and drops those whose dispensary or ward filter
' matches none of the user's dispensaries or wards. For the staff and porter types it also needs
' the user's DISPENSARYSTAFF claim, and it can append generated items-waiting and
' responsible-pharmacist messages. GetPrescriptionsInBag returns a bag's completed, undelivered
' prescriptions, either bare or with a wide graph of related entities. GetBag loads one bag for
' editing, and Bags exposes the backing set.
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.Data.Entity

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Backing store for the Bags property; Entity Framework fills it through the public setter
    ''' when the context is built.
    ''' </summary>
    Private _Bags As DbSet(Of Bag)

    ''' <summary>
    ''' Returns Nothing when the user is not found, when the type is not handled, or when a staff or
    ''' porter request comes from a user without the claim. Otherwise it returns a list, which may
    ''' be empty.
    ''' </summary>
    Public Function GetMessagesForUser(userId As String, messageType As StatusScreenMessage.MessageTypes, Optional showWaiting As Boolean = False) As List(Of StatusScreenMessage)
        Dim user As PTSUser = Me.GetUserDetails(userId, False)
        Dim msgs As New List(Of StatusScreenMessage)
        ' Both ID arrays are built before the user check, so they are queried even when the user
        ' turns out to be missing.
        Dim dispensaryList = Me.GetDispensaryListForUser(userId).Select(Function(d) d.DispensaryID).ToArray
        Dim wardList = Me.GetWardListForUser(userId, False).Select(Function(w) w.WardID).ToArray

        ' A missing user skips the Select and reaches the final Return Nothing.
        If Not IsNothing(user) Then
            Select Case messageType
                Case StatusScreenMessage.MessageTypes.External, StatusScreenMessage.MessageTypes.Patient
                    msgs = Me.StatusScreenMessages.Where(Function(m) m.MessageType = messageType And m.Active = True).ToList

                    'strip out any messages not relevant to the user's dispensary/wards
                    For i = msgs.Count - 1 To 0 Step -1
                        ' The loop runs from the last index down, so RemoveAt(i) only shifts items
                        ' already checked. With three messages, removing index 2 leaves indices 0
                        ' and 1 in place.
                        Dim msg = msgs(i)
                        ' Messages with any other filter, such as None, are kept as they are.
                        Select Case msg.MessageFilter
                            Case StatusScreenMessage.MessageFilterTypes.Dispensary
                                'message is dispensary-specific, so check the user's dispensary
                                Dim dispensaryIDs As String() = msg.MessageFilterValues.Split(",")
                                ' Here found means "remove". It starts True and becomes False at
                                ' the first listed ID the user holds. With filter values "3,7" and
                                ' user dispensaries {7}, 3 misses, 7 hits, found becomes False and
                                ' the message stays.
                                Dim found As Boolean = True
                                For Each dispensaryID As String In dispensaryIDs
                                    ' Each comma-separated entry must convert with CInt to be
                                    ' compared with the integer IDs.
                                    If dispensaryList.Contains(CInt(dispensaryID)) Then
                                        found = False
                                        Exit For
                                    End If
                                Next
                                If found = True Then
                                    msgs.RemoveAt(i)
                                End If
                            ' The ward case keeps the same rule, checked against the user's ward
                            ' IDs.
                            Case StatusScreenMessage.MessageFilterTypes.Ward
                                'message is ward-specific, so check the user's wards
                                Dim wardIDs As String() = msg.MessageFilterValues.Split(",")
                                Dim found As Boolean = True
                                For Each wardID As String In wardIDs
                                    If wardList.Contains(CInt(wardID)) Then
                                        found = False
                                        Exit For
                                    End If
                                Next
                                If found = True Then
                                    msgs.RemoveAt(i)
                                End If
                        End Select
                    Next
                    Return msgs

                Case StatusScreenMessage.MessageTypes.Staff, StatusScreenMessage.MessageTypes.Porter
                    ' FirstOrDefault yields Nothing when the claim is absent, and that never
                    ' equals "True". The user then gets Nothing at the Else branch, not an empty
                    ' list.
                    If user.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(c) c.ClaimValue).FirstOrDefault = "True" Then
                        msgs = Me.StatusScreenMessages.Where(Function(m) m.MessageType = messageType And m.Active = True).ToList

                        'strip out any messages not relevant to the user's dispensary/wards
                        For i = msgs.Count - 1 To 0 Step -1
                            ' Same dispensary and ward filtering as the External and Patient
                            ' branch.
                            Dim msg = msgs(i)
                            Select Case msg.MessageFilter
                                Case StatusScreenMessage.MessageFilterTypes.Dispensary
                                    'message is dispensary-specific, so check the user's dispensary
                                    Dim dispensaryIDs As String() = msg.MessageFilterValues.Split(",")
                                    Dim found As Boolean = True
                                    For Each dispensaryID As String In dispensaryIDs
                                        If dispensaryList.Contains(CInt(dispensaryID)) Then
                                            found = False
                                            Exit For
                                        End If
                                    Next
                                    If found = True Then
                                        msgs.RemoveAt(i)
                                    End If
                                Case StatusScreenMessage.MessageFilterTypes.Ward
                                    'message is ward-specific, so check the user's wards
                                    Dim wardIDs As String() = msg.MessageFilterValues.Split(",")
                                    Dim found As Boolean = True
                                    For Each wardID As String In wardIDs
                                        If wardList.Contains(CInt(wardID)) Then
                                            found = False
                                            Exit For
                                        End If
                                    Next
                                    If found = True Then
                                        msgs.RemoveAt(i)
                                    End If
                            End Select
                        Next

                        'add any Items Waiting message if flag set AND user is a pharmacy staff member
                        If showWaiting = True Then
                            'Display summary of number of prescriptions/items waiting at this dispensary
                            Dim uidParam = New SqlClient.SqlParameter("@userID", userId)
                            ' The 120-second timeout is set on this context's Database, so it also
                            ' applies to later commands run through this context.
                            Me.Database.CommandTimeout = 120
                            ' Each returned row describes one activity, with its item and
                            ' prescription counts at the user's dispensary.
                            Dim Waiting As List(Of WaitingMessage) = Me.Database.SqlQuery(Of WaitingMessage)("GetItemsWaitingMessage @userId", uidParam).ToList
                            If Waiting.Count > 0 Then
                                ' All rows are merged into a single unfiltered staff message shown
                                ' for 10 seconds.
                                Dim w As New StatusScreenMessage With {.Active = True, .MessageFilter = StatusScreenMessage.MessageFilterTypes.None, .MessageType = StatusScreenMessage.MessageTypes.Staff, .MessageText = "", .SecondsDuration = 10}
                                For Each wTxt In Waiting
                                    ' Singular or plural words are picked per count. NoOfItems = 1
                                    ' uses Item and 2 uses Items. Each segment ends with ", ".
                                    w.MessageText += $"{My.Resources.DisplayResources.WaitingFor} {wTxt.activity.ToLower}: {wTxt.NoOfItems} {IIf(wTxt.NoOfItems = 1, My.Resources.DisplayResources.Item, My.Resources.DisplayResources.Items)} {My.Resources.DisplayResources._On} {wTxt.NoOfPres} {IIf(wTxt.NoOfPres = 1, My.Resources.DisplayResources.Prescription, My.Resources.DisplayResources.Prescriptions)}, "
                                Next
                                ' This trims the trailing ", " from the last segment. Count > 0
                                ' guarantees at least one segment, so the text is at least two
                                ' characters long.
                                w.MessageText = Left(w.MessageText, Len(w.MessageText) - 2)
                                msgs.Add(w)
                            End If

                            'add any Responsible Pharmacist message
                            Dim rp As List(Of ResponsiblePharmacist) = Me.GetCurrentResponsiblePharmacistsForUser(userId)
                            ' Each pharmacist record returned gives one separate 10-second staff
                            ' message.
                            If Not IsNothing(rp) Then
                                For Each pharm In rp
                                    Dim r As New StatusScreenMessage With {.Active = True, .MessageFilter = StatusScreenMessage.MessageFilterTypes.None, .MessageType = StatusScreenMessage.MessageTypes.Staff, .MessageText = "", .SecondsDuration = 10}
                                    ' A record without a PTSUser means nobody is responsible for
                                    ' that dispensary. The span's alert class then switches from
                                    ' success to danger.
                                    If Not IsNothing(pharm.PTSUser) Then
                                        r.MessageText = $"<span class='alert alert-success'>{My.Resources.DisplayResources.ResponsiblePharmacistFor} {pharm.Dispensary.Description} is {pharm.PTSUser.Name} ({pharm.PTSUser.ProfRegNo})</span>"
                                    Else
                                        r.MessageText = $"<span class='alert alert-danger'>{My.Resources.DisplayResources.No} {My.Resources.DisplayResources.ResponsiblePharmacistFor} {pharm.Dispensary.Description}!</span>"
                                    End If
                                    msgs.Add(r)
                                Next
                            End If
                        End If

                        ' Staff and porter results are stored messages first, then the generated
                        ' ones.
                        Return msgs
                    Else
                        Return Nothing
                    End If
                Case Else
                    ' Message types other than the four handled ones get Nothing.
                    Return Nothing
            End Select
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Callers get Nothing if any exception is thrown, and an empty list when no prescription in
    ''' the bag is completed but undelivered.
    ''' </summary>
    Public Function GetPrescriptionsInBag(BagId As Integer, Optional simplelist As Boolean = False) As List(Of Prescription)
        Try
            If simplelist Then
                ' The simple list loads no navigation properties. Like the full list, it is sorted
                ' by Started and untracked.
                Return Me.Prescriptions.Where(Function(p) p.Bag.BagID = BagId And p.Delivered = Nothing And p.Completed <> Nothing).OrderBy(Function(o) o.Started).AsNoTracking.ToList
            Else
                ' Eager-loads patients with drugs, the type with its scanning-sequence activities,
                ' printer, ward, dispensary, and events with activity and user. It also loads each
                ' started, completed, collected, delivered, bagged and cancelled user, plus notes
                ' with their recorder and signature users.
                Return Me.Prescriptions.Where(Function(p) p.Bag.BagID = BagId And p.Delivered = Nothing And p.Completed <> Nothing).Include(Function(patients) patients.Patients.Select(Function(d) d.Drugs)).Include(Function(types) types.PrescriptionType).Include(Function(s) s.PrescriptionType.PrescriptionTypeScanningSequences.Select(Function(a) a.Activity)).Include(Function(p) p.Printer).Include(Function(c) c.CurrentWard).Include(Function(d) d.Dispensary).Include(Function(events) events.Events.Select(Function(a) a.Activity)).Include(Function(events) events.Events.Select(Function(u) u.PTSUser)).Include(Function(st) st.StartedByUser).Include(Function(co) co.CompletedByUser).Include(Function(cl) cl.CollectedByUser).Include(Function(de) de.DeliveredByUser).Include(Function(ba) ba.BaggedByUser).Include(Function(ca) ca.CancelledByUser).Include(Function(notes) notes.PrescriptionNotes.Select(Function(a) a.recordedByUser)).Include(Function(notes) notes.PrescriptionNotes.Select(Function(b) b.SignatureUser)).OrderBy(Function(p) p.Started).AsNoTracking.ToList
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetBag(BagId As Integer) As Bag
        ' Returns Nothing when no bag has the ID. The query is tracked, so edits to the bag, its
        ' wards or its prescription types can be saved through this context.
        Return Me.Bags.Where(Function(b) b.BagID = BagId).Include(Function(a) a.Wards).Include(Function(b) b.PrescriptionTypes).FirstOrDefault
    End Function

    ''' <summary>
    ''' Exposes the bag set for queries such as GetBag.
    ''' </summary>
    Public Property Bags() As DbSet(Of Bag)
        Get
            Return _Bags
        End Get
        Set(ByVal value As DbSet(Of Bag))
            _Bags = value
        End Set
    End Property

End Class
