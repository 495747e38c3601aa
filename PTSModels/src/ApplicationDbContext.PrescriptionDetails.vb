' Looks up one prescription by ID with its related records eagerly loaded, in a minimal form or a
' full form. The full form runs one large Include query, then loads the change audits and,
' optionally, the attachments in separate queries, along with each of their users. If that
' prescription's loaded Events collection is empty, ArchiveEvents is called and the events are
' queried directly. Both methods return Nothing on any exception, and only the full form reports
' the message, through loadError.
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.Data.Entity
Imports System
Imports System.Linq
Imports System.Web
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity.Spatial
Imports System.Data.Entity.Core.Objects
Imports System.Net.Mail
Imports System.Data
Imports System.Runtime.InteropServices

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Loads only the type with its scanning-sequence activities and the events with their activity
    ''' and user. Nothing is returned both for an unknown ID and for any exception, so callers
    ''' cannot tell the two apart.
    ''' </summary>
    Public Function GetMinimalPrescriptionDetails(prescriptionId As Integer) As Prescription
        Try
            Return Me.Prescriptions.Include(Function(pt) pt.PrescriptionType).
                Include(Function(pts) pts.PrescriptionType.PrescriptionTypeScanningSequences.Select(Function(a) a.Activity)).
                Include(Function(events) events.Events.Select(Function(a) a.Activity)).
                Include(Function(events) events.Events.Select(Function(a) a.PTSUser)).
                FirstOrDefault(Function(p) p.PrescriptionID = prescriptionId)

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function GetPrescriptionDetails(prescriptionId As Integer, Optional ByRef loadError As String = "", Optional loadFiles As Boolean = False) As Prescription
        Dim prescription As Prescription
        Try
            ' The empty handler discards this context's SQL log output, and it stays assigned for
            ' later queries on the same context.
            Database.Log = Sub(s As String)
                           End Sub

            ' The string path reaches Drug through the Patients and Drugs collections.
            prescription = Prescriptions.Include(Function(a) a.Patients).
            Include(Function(patients) patients.Patients.Select(Function(c) c.CostCentre)).
            Include(Function(patients) patients.Patients.Select(Function(d) d.Drugs)).
            Include("Patients.Drugs.Drug").
            Include(Function(types) types.PrescriptionType).
            Include(Function(s) s.PrescriptionType.PrescriptionTypeScanningSequences.Select(Function(a) a.Activity)).
            Include(Function(p) p.Printer).
            Include(Function(c) c.OriginatingWard).
            Include(Function(c) c.CurrentWard).
            Include(Function(d) d.Dispensary).
            Include(Function(dp) dp.Dispensary.DispensaryPrinters).
            Include(Function(events) events.Events.Select(Function(a) a.Activity)).
            Include(Function(events) events.Events.Select(Function(u) u.PTSUser)).
            Include(Function(re) re.RequestedByUser).
            Include(Function(st) st.StartedByUser).
            Include(Function(co) co.CompletedByUser).
            Include(Function(cl) cl.CollectedByUser).
            Include(Function(de) de.DeliveredByUser).
            Include(Function(ba) ba.BaggedByUser).
            Include(Function(ca) ca.CancelledByUser).
            Include(Function(b) b.Bag).
            Include(Function(notes) notes.PrescriptionNotes.Select(Function(a) a.recordedByUser)).
            Include(Function(notes) notes.PrescriptionNotes.Select(Function(b) b.SignatureUser)).
            Include(Function(notes) notes.PrescriptionNotes.Select(Function(c) c.Note)).
            FirstOrDefault(Function(p) p.PrescriptionID = prescriptionId)

            ' MySQL's provider cannot build the include query with the change audits or the
            ' attachments as well (NullReferenceException), so they and their users are loaded after it.
            If Not IsNothing(prescription) Then
                Entry(prescription).Collection(Function(audits) audits.PrescriptionChangeAudits).Load()
                ' Each audit's User is loaded with its own query, so the number of round trips
                ' grows with the audit count.
                prescription.PrescriptionChangeAudits.ForEach(Sub(a) Entry(a).Reference(Function(u) u.User).Load())
                ' Attachments and their users are loaded only when the caller asks for them.
                If loadFiles Then
                    Entry(prescription).Collection(Function(files) files.Attachments).Load()
                    prescription.Attachments.ForEach(Sub(a) Entry(a).Reference(Function(u) u.PTSUser).Load())
                End If
            End If

            '' get the events if not already retrieved (they can be quite large subsets
            If Not IsNothing(prescription) AndAlso prescription.Events.Count = 0 Then
                ArchiveEvents(prescription.PrescriptionID)
                ' Replaces the collection with every event for this prescription, queried after
                ' ArchiveEvents runs and sorted by ascending EventID.
                prescription.Events = Me.Events.Where(Function(ev) ev.PrescriptionID = prescription.PrescriptionID).OrderBy(Function(ev) ev.EventID).ToList
            End If

            If IsNothing(prescription) Then
                ' If the eager query found nothing, a plain lookup is tried, so a match returns
                ' without its related records.
                prescription = Me.Prescriptions.FirstOrDefault(Function(p) p.PrescriptionID = prescriptionId)
            End If

            Return prescription
        Catch ex As Exception
            Try
                ' The message reaches the caller only through the ByRef argument; when it is
                ' omitted, the text is lost.
                loadError = ex.Message
            Catch exc As Exception

            End Try

            ' On any failure the caller gets Nothing, even if part of the prescription had already
            ' loaded.
            Return Nothing
        End Try
    End Function

End Class
