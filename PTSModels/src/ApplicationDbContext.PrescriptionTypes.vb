' Adds prescription-type queries to the Entity Framework context. One loads a single prescription
' type with its related dispensaries, notes, scanning sequences and role permissions. One searches
' the prescription types reachable through a user's dispensaries. Three list the activities, notes
' or dispensaries not yet attached to a given type. Those three return Nothing instead of throwing
' when anything fails, so callers must check for Nothing.
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework


Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)



    Public Property EPrescribeOrderTypeMappings As DbSet(Of EPrescribeOrderTypeMapping)

    ''' <summary>
    ''' Loads the type in one eager query, including nested activities, job roles and notes, and
    ''' returns Nothing when no type has the given ID.
    ''' </summary>
    Public Function GetPrescriptionType(PrescriptionTypeId As Integer) As PrescriptionType
        Dim result As PrescriptionType = (From p In PrescriptionTypes.Include(Function(a) a.Dispensaries).Include(Function(a) From x In a.Dispensaries Select x.PrescriptionTypes).Include(Function(b) b.EPrescribeOrderTypeMappings).Include(Function(c) c.PrescriptionTypeNotes).Include(Function(d) d.PrescriptionTypeScanningSequences).Include(Function(e) From f In e.PrescriptionTypeScanningSequences Select f.Activity).Include(Function(e) From f In e.PrescriptionTypeScanningSequences Select f.Activity.JobRoles).Include(Function(g) From h In g.PrescriptionTypeNotes Select h.Note).Include(Function(i) i.PrescriptionTypeRolePermissions).Include(Function(j) From k In j.PrescriptionTypeRolePermissions Select k.JobRole) Where p.PrescriptionTypeID = PrescriptionTypeId).FirstOrDefault

        ' MySQL's provider cannot build the query with both collections of the dispensaries, so
        ' their printers are loaded after it.
        If Not IsNothing(result) Then result.Dispensaries.ForEach(Sub(d) Entry(d).Collection(Function(x) x.DispensaryPrinters).Load())

        ' Rebuilds the permission list in place, sorted by job role description, so callers keep
        ' the same collection object; for example, "Pharmacist" then "Admin" becomes "Admin" then
        ' "Pharmacist". The sort relies on JobRole being included in the query above.
        If Not IsNothing(result) AndAlso Not IsNothing(result.PrescriptionTypeRolePermissions) Then
            Dim returnList As List(Of PrescriptionTypeRolePermission) = result.PrescriptionTypeRolePermissions
            Dim tempList As List(Of PrescriptionTypeRolePermission) = (From r In returnList Order By r.JobRole.Description).ToList
            result.PrescriptionTypeRolePermissions.Clear()

            For Each ttt In tempList
                result.PrescriptionTypeRolePermissions.Add(ttt)
            Next

        End If


        Return result

    End Function

    ''' <summary>
    ''' Matches descriptions case-insensitively as substrings, and only through dispensaries linked
    ''' to UserID.
    ''' </summary>
    Public Function SearchPrescriptionTypesForUser(UserID As String, q As String) As IEnumerable(Of KeyValuePair(Of Integer, String))
        ' Distinct removes duplicates when a type sits in several of the user's dispensaries; for
        ' example, type 5 "Methadone" in two dispensaries yields one pair, since KeyValuePair
        ' compares both key and value.
        Dim b As IEnumerable(Of KeyValuePair(Of Integer, String)) = (From disp In UserDispensaries
                                    From prestype In disp.Dispensary.PrescriptionTypes
                                    Where disp.PTSUserId = UserID AndAlso prestype.Description.ToUpper.Contains(q.ToUpper)
                                    Select prestype.PrescriptionTypeID, prestype.Description).AsEnumerable.Select(Function(p) New KeyValuePair(Of Integer, String)(p.PrescriptionTypeID, p.Description)).Distinct.ToList

        Return b


    End Function


    Public Function getRemainingActivitiesForPrecriptionType(PrescriptionTypeId As Integer) As IEnumerable(Of Activity)
        Try
            Dim activityList As List(Of Activity)

            ' Loads every activity into memory, then keeps only prescription-related ones.
            activityList = (From a In Activities.ToList Where a.PrescriptionRelated = True).ToList
            ' Except compares by object identity, which works here because the context hands back
            ' the same tracked instance for an entity it has already loaded.
            activityList = activityList.Except(PrescriptionTypeScanningSequences.Where(Function(p) p.PrescriptionTypeId = PrescriptionTypeId).Select(Function(p) p.Activity).AsEnumerable).ToList

            Return activityList
        Catch ex As Exception
            Return Nothing
        End Try


    End Function

    Public Function getRemainingPrescriptionTypeNotesForPrescriptionType(PrescriptionTypeId As Integer) As IEnumerable(Of Note)
        Try
            ' Only these four note types can be offered for a prescription type.
            Dim listOfNoteTypes As Note.NoteTypes() = {Note.NoteTypes.Other, Note.NoteTypes.Suspension, Note.NoteTypes.Cancellation, Note.NoteTypes.Collection}

            Dim allowedNotes As List(Of Note) = (From a In Notes Where listOfNoteTypes.Contains(a.NoteType)).ToList


            Dim TypeNotes As List(Of Note) = (From p In PrescriptionTypeNotes Where p.PrescriptionTypeID = PrescriptionTypeId Select p.Note).ToList

            Dim RemainingPTNotes As List(Of Note)
            If TypeNotes Is Nothing Then
                RemainingPTNotes = allowedNotes
            Else
                ' Notes already attached are excluded by NoteID, not by reference.
                RemainingPTNotes = allowedNotes.Where(Function(x) Not TypeNotes.Any(Function(y) y.NoteID = x.NoteID)).ToList
            End If


            Return RemainingPTNotes
        Catch ex As Exception
            Return Nothing
        End Try


    End Function

    Public Function getRemainingDispensariesForPrecriptionType(PrescriptionTypeId As Integer) As IEnumerable(Of Dispensary)
        Try
            Dim allDispensaries As List(Of Dispensary) = Dispensaries.ToList

            ' Yields the matching type's Dispensaries collection, or Nothing when the ID matches
            ' no type, in which case every dispensary is returned.
            Dim dispensariesForPrescriptionType As List(Of Dispensary) = (From p In PrescriptionTypes Where p.PrescriptionTypeID = PrescriptionTypeId Select p.Dispensaries).FirstOrDefault

            Dim myList As List(Of Dispensary)
            If dispensariesForPrescriptionType Is Nothing Then
                myList = allDispensaries
            Else
                ' Existing links are excluded by DispensaryID.
                myList = allDispensaries.Where(Function(x) Not dispensariesForPrescriptionType.Any(Function(y) y.DispensaryID = x.DispensaryID)).ToList
            End If

            Return myList
        Catch ex As Exception
            Return Nothing
        End Try


    End Function


End Class
