' Extends the Entity Framework identity context with queries that load dispensaries and their
' related data. Three loaders each return one dispensary, or Nothing when there is no match. They
' differ in the lookup key and in how much related data they load in the same query. Other methods
' scope dispensaries to a user through UserDispensaries links: a private list, a search returning
' id/description pairs, and a detached graph whose closing activity and notes are filled by
' separate lookups.
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.Data.Entity
Imports System.Collections
Imports System.Data.Entity.Infrastructure

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)


    ' DBSet<T> we need for each table
    Private _DispensaryBankHolidays As DbSet(Of DispensaryBankHoliday)

    ''' <summary>
    ''' Exposes the DispensaryBankHoliday table. Because it is public with a setter, Entity
    ''' Framework can assign the set when it initialises the context.
    ''' </summary>
    Public Property DispensaryBankHolidays As DbSet(Of DispensaryBankHoliday)
        Get
            Return _DispensaryBankHolidays
        End Get
        Set(value As DbSet(Of DispensaryBankHoliday))
            _DispensaryBankHolidays = value
        End Set
    End Property

    Public Function GetDispensary(DispensaryId As Integer) As Dispensary

        ' Loads the widest graph here. It nests into printers, drugs, wards and users, so screens
        ' can read a dispensary's items without lazy loads.
        Dim foundDispensary = Me.Dispensaries.Where(Function(d) d.DispensaryID = DispensaryId) _
            .Include(Function(a) a.PrescriptionTypes) _
            .Include(Function(b) b.DispensaryPrinters) _
            .Include(Function(p) p.DispensaryPrinters.Select(Function(pr) pr.Printer)) _
            .Include(Function(dr) dr.Drugs) _
            .Include(Function(e) e.Drugs.Select(Function(drd) drd.Drug)) _
            .Include(Function(c) c.Wards) _
            .Include(Function(wd) wd.Wards.Select(Function(a) a.Ward)) _
            .Include(Function(d) d.UserDispensaries) _
            .Include(Function(g) g.UserDispensaries.Select(Function(w) w.PTSUser)) _
            .Include(Function(h) h.BankHolidays) _
            .Include(Function(i) i.DispensaryClosingActivity) _
            .FirstOrDefault

        Return foundDispensary

    End Function

    Public Function GetDispensaryForAPI(DispensaryId As Integer) As Dispensary

        ' Loads a shallower graph than GetDispensary: link rows only, without the nested Printer,
        ' Drug or Ward, plus DefaultEPrescribingUser.
        Dim foundDispensary = Me.Dispensaries.Where(Function(d) d.DispensaryID = DispensaryId) _
            .Include(Function(a) a.PrescriptionTypes) _
            .Include(Function(b) b.DispensaryPrinters) _
            .Include(Function(dr) dr.Drugs) _
            .Include(Function(c) c.Wards) _
            .Include(Function(h) h.BankHolidays) _
            .Include(Function(i) i.DefaultEPrescribingUser) _
            .FirstOrDefault

        Return foundDispensary

    End Function

    Public Function GetDispensaryFromEPrescribingId(EPrescribingID As String) As Dispensary

        ' Matches on the external EPrescribingID string instead of the numeric key. Only the first
        ' match is returned.
        Dim foundDispensary = Me.Dispensaries.Where(Function(d) d.EPrescribingID = EPrescribingID) _
            .Include(Function(a) a.PrescriptionTypes) _
            .Include(Function(b) b.DispensaryPrinters) _
            .Include(Function(dr) dr.Drugs) _
            .Include(Function(c) c.Wards) _
            .Include(Function(h) h.BankHolidays) _
            .FirstOrDefault

        Return foundDispensary

    End Function

    Private Function GetDispensariesForUser(UserID As String) As IEnumerable(Of Dispensary)

        Dim Dispensaries As IEnumerable(Of Dispensary)
        ' Any id with the TEMPLATE prefix sees every dispensary rather than only its linked ones.
        If UserID.StartsWith("TEMPLATE") Then
            Dispensaries = Me.Dispensaries.OrderBy(Function(d) d.Description).ToList
        Else
            ' ToList runs the query now, so callers enumerate a fixed list and not a live query.
            Dispensaries = Me.UserDispensaries.Where(Function(d) d.PTSUserId = UserID) _
                         .OrderBy(Function(d) d.Dispensary.Description).Select(Function(d) d.Dispensary).OrderBy(Function(x) x.Description).ToList

        End If
        Return Dispensaries

    End Function


    Public Function GetClosedDispensariesForUser(UserID As String) As List(Of Dispensary)

        ' This call is outside the Try, so its exceptions reach the caller rather than becoming
        ' Nothing.
        Dim user = GetUserDetails(UserID, False)

        Try

            'Get the dispensary IDs for the dispensaries the user has access to
            Dim AllowedDispensaryIDs = user.UserDispensaries.Where(Function(d) d.Active).Select(Function(d) d.DispensaryID).ToList

            ' AsNoTracking returns detached entities. The closing activity and notes below are
            ' therefore assigned by hand, each with its own query.
            Dim Dispensaries = Me.Dispensaries.Where(Function(d) AllowedDispensaryIDs.Contains(d.DispensaryID)) _
                     .Include(Function(d) d.PrescriptionTypes) _
                     .AsNoTracking _
                     .ToList

            For Each dis In Dispensaries

                If Not IsNothing(dis.DispensaryClosingActivityID) Then
                    dis.DispensaryClosingActivity = Me.Activities.Where(Function(a) a.ActivityID = dis.DispensaryClosingActivityID).FirstOrDefault
                Else
                    dis.DispensaryClosingActivity = Nothing
                End If

                For Each PrescriptionType In dis.PrescriptionTypes

                    ' Notes were not eager-loaded, so the collection may be Nothing and the loop
                    ' is skipped.
                    If Not IsNothing(PrescriptionType.PrescriptionTypeNotes) Then
                        For Each typeNote In PrescriptionType.PrescriptionTypeNotes

                            typeNote.Note = Me.Notes.Where(Function(no) no.NoteID = typeNote.NoteID).FirstOrDefault

                        Next
                    End If

                Next

            Next

            Return Dispensaries

        Catch ex As Exception
            ' Any failure in the loading steps yields Nothing rather than a partial list.
            Return Nothing
        End Try

    End Function

    Public Function SearchDispensariesForUser(ByVal UserID As String, q As String) As IEnumerable(Of KeyValuePair(Of String, String))
        ' Both sides are lower-cased, so q "ward" matches "North Ward". The implicit String
        ' conversion of DispensaryID happens after AsEnumerable, in memory. Distinct then removes
        ' pairs whose key and value are both equal.
        Dim Dispensaries = (From a In Me.UserDispensaries Where a.Dispensary.Description.ToLower.Contains(q.ToLower) And a.PTSUserId = UserID
                            Select a.DispensaryID, a.Dispensary.Description).AsEnumerable _
                            .Select(Function(a) New KeyValuePair(Of String, String)(a.DispensaryID, a.Description)).Distinct
        Return Dispensaries.ToList

    End Function

End Class
