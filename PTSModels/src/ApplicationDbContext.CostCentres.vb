' Extends the application's Identity-based Entity Framework context with queries for
' prescription-type notes and send triggers, a dispensary wait-time estimate, labels for public
' status-check fields, and cost centre lookup and search. Each method reads the context's own sets
' or loaded navigation collections and returns plain lists or strings. The wait estimate combines
' a dispensary's configured minimum with recent prescription timings. The partial class also
' exposes the regimen entity sets.
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework


Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    Public Function getNotesForPrescriptionTypeSendTrigger(PrescriptionTypeId As Integer, sendTrigger As PrescriptionTypeNote.SendTriggers) As List(Of Note)
        Dim pt = GetPrescriptionType(PrescriptionTypeId)
        Select Case sendTrigger
            Case PrescriptionTypeNote.SendTriggers.Delivery
                If pt.RecordCollection Then
                    pt.PrescriptionTypeNotes.Where(Function(p) p.RecordCollected).Select(Function(p) p.Note).ToList
                Else
                    pt.PrescriptionTypeNotes.Where(Function(p) p.SendTrigger = PrescriptionTypeNote.SendTriggers.Completion).Select(Function(p) p.Note).ToList
                End If
            Case Else
                pt.PrescriptionTypeNotes.Where(Function(p) p.SendTrigger = sendTrigger).Select(Function(p) p.Note).ToList
        End Select
        ' The value returned is the prescription type's notes whose SendTrigger equals the
        ' requested trigger, taken from the entity's loaded PrescriptionTypeNotes collection.
        Return pt.PrescriptionTypeNotes.Where(Function(p) p.SendTrigger = sendTrigger).Select(Function(p) p.Note).ToList
    End Function

    Public Function GetPrescriptionTypeSendTriggers(recordCollection As Boolean, recordDelivery As Boolean, Optional isRenrario As Boolean = False) As IEnumerable(Of PrescriptionTypeNote.SendTriggers)
        ' Starts from every value of the SendTriggers enum, then removes those the caller's
        ' settings rule out.
        Dim triggers As List(Of PrescriptionTypeNote.SendTriggers) = System.Enum.GetValues(GetType(PrescriptionTypeNote.SendTriggers)).Cast(Of Object)().Select(Function(s) CType(s, PrescriptionTypeNote.SendTriggers)).ToList
        Dim renrarioTriggers() As PrescriptionTypeNote.SendTriggers = {PrescriptionTypeNote.SendTriggers.RenrarioCollected, PrescriptionTypeNote.SendTriggers.RenrarioLoaded, PrescriptionTypeNote.SendTriggers.RenrarioRemoved, PrescriptionTypeNote.SendTriggers.RenrarioUpdated, PrescriptionTypeNote.SendTriggers.RenrarioCreated, PrescriptionTypeNote.SendTriggers.RenrarioCancelled}
        ' Walking the list backwards means RemoveAt only shifts items that have already been
        ' visited.
        For i = triggers.Count - 1 To 0 Step -1
            If triggers(i) = PrescriptionTypeNote.SendTriggers.Delivery AndAlso Not recordDelivery Then triggers.RemoveAt(i)
            If triggers(i) = PrescriptionTypeNote.SendTriggers.Collection AndAlso Not recordCollection Then triggers.RemoveAt(i)
            If renrarioTriggers.Contains(triggers(i)) AndAlso Not isRenrario Then triggers.RemoveAt(i)
        Next
        Return triggers
    End Function

    Public Function GetAverageWaitLastHourForPresTypeAndDispensary(prescriptionTypeId As Integer, dispensaryId As Integer, useShortFormat As Boolean) As String
        Dim avg As Long
        ' MinimumWait is multiplied by 60 so it can be compared with waits measured in seconds.
        Dim min = (From m In Dispensaries Where m.DispensaryID = dispensaryId Select m.MinimumWait * 60).FirstOrDefault
        Dim ret As String = ""
        ' Only prescriptions started today and completed within the last 60 minutes, in a finished
        ' or cancelled status, count towards the average.
        Dim avgWaitLastHour = (From p In Prescriptions
                               Where p.PrescriptionTypeId = prescriptionTypeId And p.DispensaryId = dispensaryId And
                               p.Started.Value > DbFunctions.TruncateTime(Date.Now) And p.Completed.Value > DbFunctions.AddMinutes(Date.Now, -60) And
                               (p.Status = Prescription.PrescriptionStatus.Complete Or p.Status = Prescription.PrescriptionStatus.Cancelled Or p.Status = Prescription.PrescriptionStatus.Delivered Or p.Status = Prescription.PrescriptionStatus.Collected Or p.Status = Prescription.PrescriptionStatus.WaitingForCollection)
                               Select p).ToList
        If Not IsNothing(avgWaitLastHour) Then
            If avgWaitLastHour.Count > 0 Then
                ' Each wait is the seconds from Started to Completed, and the Double average is
                ' converted into the Long. For example, waits of 300 and 900 seconds give 600, and
                ' a MinimumWait of 15 raises this to 900.
                avg = avgWaitLastHour.Select(Function(p) DateDiff(DateInterval.Second, p.Started.Value, p.Completed.Value)).Average
                ' The configured minimum acts as a floor, so the estimate never shows less than
                ' the dispensary's minimum.
                If avg < min Then avg = min
            Else
                avg = min
            End If
        Else
            avg = min
        End If
        ' Only the Hours and Minutes components are shown, so leftover seconds are dropped. For
        ' example, 600 seconds gives "00:10" in short format.
        Dim t = TimeSpan.FromSeconds(avg)
        If useShortFormat Then
            If t.Hours > 0 Then
                ret = t.Hours.ToString.PadLeft(2, "0"c) & ":" & t.Minutes.ToString.PadLeft(2, "0"c)
            Else
                ret = "00:" & t.Minutes.ToString.PadLeft(2, "0"c)
            End If
        Else
            If t.Hours > 0 Then
                ' The long format uses localised unit words from the display resources, giving for
                ' example "01 <Hours> 05 <Mins>" for 3900 seconds.
                ret = t.Hours.ToString.PadLeft(2, "0"c) & " " & My.Resources.DisplayResources.Hours & " " & t.Minutes.ToString.PadLeft(2, "0"c) & " " & My.Resources.DisplayResources.Mins
            Else
                ret = t.Minutes.ToString.PadLeft(2, "0"c) & " " & My.Resources.DisplayResources.Mins
            End If
        End If
        Return ret
    End Function

    Public Function GetPublicStatusCheckSecurityFields() As List(Of DictionaryEntry)
        ' Keys are fixed field identifiers. The two ID labels come from app settings and the rest
        ' come from display resources.
        Return New List(Of DictionaryEntry) From {
            New DictionaryEntry() With {.Key = "NationalId", .Value = GetAppSetting("NATIONALID")},
            New DictionaryEntry() With {.Key = "LocalId", .Value = GetAppSetting("LOCALID")},
            New DictionaryEntry() With {.Key = "FamilyName", .Value = My.Resources.DisplayResources.FamilyName},
            New DictionaryEntry() With {.Key = "Mobile", .Value = My.Resources.DisplayResources.Mobile},
            New DictionaryEntry() With {.Key = "EMail", .Value = My.Resources.DisplayResources.EMail},
            New DictionaryEntry() With {.Key = "DOB", .Value = My.Resources.DisplayResources.DOB}
        }
    End Function

    Public Function GetCostCentre(id As String) As CostCentre
        ' Returns Nothing when no cost centre has this ID.
        Return (From c In CostCentres Where c.CostCentreID = id).FirstOrDefault
    End Function

    Public Function GetCostCentres(Optional showInactive As Boolean = False) As List(Of CostCentre)
        ' Both branches sort by Description. Inactive cost centres are included only when
        ' showInactive is True.
        If showInactive Then
            Return (From c In CostCentres Select c Order By c.Description).ToList
        Else
            Return (From c In CostCentres Where c.Active = True Order By c.Description).ToList
        End If
    End Function

    Public Function SearchCostCentresForUser(userId As String, q As String) As IEnumerable(Of KeyValuePair(Of String, String))
        ' The match is a case-insensitive substring test on Description, so an empty q matches
        ' every description. Distinct runs in memory on the key/value pairs to drop duplicate ID
        ' and description combinations.
        Return (From a In CostCentres Where a.Description.ToLower.Contains(q.ToLower) Select New With {.CostCentreID = a.CostCentreID, .Description = a.Description}).OrderBy(Function(s) s.Description).AsEnumerable.Select(Function(r) New KeyValuePair(Of String, String)(r.CostCentreID, r.Description)).Distinct.ToList
    End Function

    ''' <summary>
    ''' Entity sets for regimens and their items, which make them queryable through this context.
    ''' </summary>
    Public Property Regimens As DbSet(Of Regimen)
    Public Property RegimenItems As DbSet(Of RegimenItem)

End Class
