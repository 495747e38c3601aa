' Adds the note data to the application's database context: the note and note-permission sets,
' lookups that load notes with their related activity and role data, and a stored-procedure call
' for an average wait time. The role-aware lookups read role permissions through each note's
' permission rows. The list queries use AsNoTracking, so edits to their results are not saved by
' this context.
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Entity.ModelConfiguration.Conventions
Imports System.Web.Hosting
Imports System.Web.Mvc
Imports System.Security.Principal
Imports Microsoft.AspNet.Identity
Imports System.Data.Entity.Infrastructure
Imports System.IO
Imports System.Data.Entity.Core.Objects

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Looks up the user view first, because the stored procedure takes that view's homepage tab
    ''' and user rather than the view id. A missing view, a failed query or an empty result all give
    ''' a zero TimeSpan, so callers cannot tell these cases from a real zero average.
    ''' </summary>
    Public Overridable Function GetAverageWaitForHomepageTabHeader(userViewId As Integer, groupText As String, lastHourOnly As Boolean) As TimeSpan
        Dim uv = UserViews.FirstOrDefault(Function(u) u.UserViewID = userViewId)
        If uv Is Nothing Then Return New TimeSpan
        Dim parHomepageTabId = New SqlClient.SqlParameter("@homepagetabid", uv.HomepageTabID)
        Dim parGroupText = New SqlClient.SqlParameter("@grouptext", groupText)
        Dim parLastHourOnly = New SqlClient.SqlParameter("@lastHourOnly", lastHourOnly)
        Dim parUserId = New SqlClient.SqlParameter("@userId", uv.PTSUserID)
        Try
            ' FirstOrDefault on an empty result gives TimeSpan's default value, which is zero.
            Dim averageWait = Me.Database.SqlQuery(Of TimeSpan)("GetAverageWaitForHomepageTabHeader @homepagetabid, @grouptext, @lastHourOnly, @userId", parHomepageTabId, parGroupText, parLastHourOnly, parUserId).FirstOrDefault
            Return averageWait
        Catch ex As Exception
            Return New TimeSpan
        End Try
    End Function

    Private _Notes As System.Data.Entity.DbSet(Of Note)
    Public Property Notes() As System.Data.Entity.DbSet(Of Note)
        Get
            Return _Notes
        End Get
        Set(ByVal value As System.Data.Entity.DbSet(Of Note))
            _Notes = value
        End Set
    End Property
    Private _NoteRolePermissions As DbSet(Of NoteRolePermission)
    Public Property NoteRolePermissions() As DbSet(Of NoteRolePermission)
        Get
            Return _NoteRolePermissions
        End Get
        Set(value As DbSet(Of NoteRolePermission))
            _NoteRolePermissions = value
        End Set
    End Property
    Public Function GetNote(noteId As Integer) As Note
        ' Eagerly loads the error activity with its job roles, and the permission rows with each
        ' row's job role, so the sort below can read JobRole.Description without separate loads.
        Dim note = Me.Notes.Include(Function(a) a.ErrorActivity).Include(Function(b) b.ErrorActivity.JobRoles).Include(Function(i) i.NoteRolePermissions).Include(Function(j) j.NoteRolePermissions.Select(Function(k) k.JobRole)).FirstOrDefault(Function(n) n.NoteID = noteId)
        If Not IsNothing(note) AndAlso Not IsNothing(note.NoteRolePermissions) Then
            ' Copies the sorted rows, then clears and refills the same collection, so the note
            ' comes back with its permissions in description order rather than replacing the
            ' collection object.
            Dim sorted = note.NoteRolePermissions.OrderBy(Function(a) a.JobRole.Description).ToList
            note.NoteRolePermissions.Clear()
            For Each item In sorted
                note.NoteRolePermissions.Add(item)
            Next
        End If
        Return note
    End Function
    Public Function GetSystemNote(whichnote As SystemNotes) As Note
        Dim whichnoteText = whichnote.ToString
        ' A system note is found by its text matching the enum member's name, so SystemNotes.X
        ' matches a System note whose Text is "X".
        Return Notes.FirstOrDefault(Function(n) n.NoteType = Note.NoteTypes.System And n.Text = whichnoteText)
    End Function
    Public Function GetNotesByType(noteType As Note.NoteTypes, Optional ByVal minStatus As Prescription.PrescriptionStatus = Prescription.PrescriptionStatus.Delivered, Optional ByVal JobRoleID As Integer = 0, Optional ByVal Permission As PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions = PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Optional ByVal whichMenu As Note.MenuShown = Nothing) As List(Of Note)
        Dim notesForJobRole As New List(Of Note)
        ' A JobRoleID of 0 means no role filter. The minimum prescription status applies only to
        ' notes of type Other, in both branches.
        If JobRoleID = 0 Then
            If noteType = Note.NoteTypes.Other Then
                notesForJobRole = Notes.Where(Function(n) n.NoteType = noteType And CInt(n.NoteMinPrescriptionDisplayStatus) <= minStatus).OrderBy(Function(n) n.AbbreviatedText).AsNoTracking.ToList
            Else
                notesForJobRole = Notes.Where(Function(n) n.NoteType = noteType).OrderBy(Function(n) n.AbbreviatedText).AsNoTracking.ToList
            End If
        Else
                If noteType = Note.NoteTypes.Other Then
                    ' Keeps a note only when it has a permission row for this job role with a
                    ' level at or above the requested one. The default requested level is Create.
                    notesForJobRole = (From n In Notes
                                       From p In n.NoteRolePermissions
                                       Where n.NoteType = noteType And p.Permission >= Permission And p.JobRoleID = JobRoleID And n.NoteMinPrescriptionDisplayStatus <= minStatus
                                       Order By n.AbbreviatedText
                                       Select n).AsNoTracking.ToList
                Else
                    notesForJobRole = (From n In Notes
                                       From p In n.NoteRolePermissions
                                       Where n.NoteType = noteType And p.Permission >= Permission And p.JobRoleID = JobRoleID
                                       Order By n.AbbreviatedText
                                       Select n).AsNoTracking.ToList
                End If
            End If

        ' whichMenu is an enum, so this check is not skipped when the argument is omitted. Its
        ' default is zero, and HasFlag with zero is true for every value, so then all notes are
        ' kept.
        If Not IsNothing(whichMenu) Then
            ' Walks the list backwards so that RemoveAt does not shift the indexes still to be
            ' visited.
            For index = notesForJobRole.Count - 1 To 0 Step -1
                If notesForJobRole(index).ShowWhere.HasFlag(whichMenu) Then
                    'keep note
                Else
                    'remove
                    notesForJobRole.RemoveAt(index)
                End If
            Next
        End If
        Return notesForJobRole
    End Function
    Public Function GetNotesForPrescriptionType(prescriptiontypeId As Integer) As List(Of PrescriptionTypeNote)
        ' Includes each link's Note so that callers get the note details along with the links for
        ' that prescription type.
        Return PrescriptionTypeNotes.Where(Function(n) n.PrescriptionTypeID = prescriptiontypeId).Include(Function(a) a.Note).ToList
    End Function
End Class
