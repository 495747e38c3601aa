' Adds note and ward lookups to the Entity Framework identity context. Note queries drop rows
' whose NoteType is 6 unless showSystem is true, and note search matches case-insensitively by
' upper-casing both the columns and the search term. Ward lookups find one ward by numeric id or
' by EPrescribingID and eager-load related graphs through chained Include calls, while the list
' query loads a lighter graph. Every method runs its query before returning, so a missing ward
' comes back as Nothing.
Option Strict On

Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.Web.Security.AntiXss
Imports System.Data.Entity.Validation
Imports System.Data.Entity.Infrastructure.Interception
Imports System.Data.Common

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

#Region "DB Sets that need to be accessed in code (add as necessary)"

    ''' <summary>
    ''' Loads each note with its ErrorActivity, and ToList runs the query at once.
    ''' </summary>
    Public Function GetNotesForUser(UserID As String, showSystem As Boolean) As IEnumerable(Of Note)
        Dim qry As IQueryable(Of Note)
        If showSystem Then
            qry = Notes.Select(Function(n) n).Include(Function(a) a.ErrorActivity)
        Else
            qry = Notes.Where(Function(n) n.NoteType <> 6).Include(Function(a) a.ErrorActivity)
        End If
        Return qry.ToList
    End Function

    Public Function SearchNotesForUser(UserID As String, q As String, showSystem As Boolean) As IEnumerable(Of KeyValuePair(Of Integer, String))
        Dim result As IEnumerable(Of KeyValuePair(Of Integer, String))
        If showSystem Then
            ' The anonymous projection is translated to SQL, and AsEnumerable moves the
            ' KeyValuePair construction into memory, since LINQ to Entities cannot call that
            ' constructor. Distinct then drops pairs with equal id and text; for example, a search
            ' for "dose" matches "Dose given" in either AbbreviatedText or Text.
            result = Notes.Where(Function(n) n.AbbreviatedText.ToUpper.Contains(q.ToUpper) Or n.Text.ToUpper.Contains(q.ToUpper)).Select(Function(n) New With {n.NoteID, n.AbbreviatedText}).AsEnumerable.Select(Function(a) New KeyValuePair(Of Integer, String)(a.NoteID, a.AbbreviatedText)).Distinct.ToList
        Else
            ' Same search as above, plus the NoteType 6 exclusion.
            result = Notes.Where(Function(n) (n.AbbreviatedText.ToUpper.Contains(q.ToUpper) Or n.Text.ToUpper.Contains(q.ToUpper)) And n.NoteType <> 6).Select(Function(n) New With {n.NoteID, n.AbbreviatedText}).AsEnumerable.Select(Function(a) New KeyValuePair(Of Integer, String)(a.NoteID, a.AbbreviatedText)).Distinct.ToList
        End If

        Return result
    End Function
#End Region

#Region "Ward"
    Public Property WardDispensaries As DbSet(Of WardDispensary)
    Public Property WardDrugs As DbSet(Of WardDrug)

    Public Function GetWard(id As Integer, Optional loadDrugs As Boolean = False) As Ward
        Dim result As Ward
        If loadDrugs Then
            ' With loadDrugs, the ward's Drugs and each linked Drug entity are loaded as well.
            result = Me.Wards.Where(Function(w) w.WardID = id).Include(Function(a) a.Dispensaries).Include(Function(b) b.Dispensaries.Select(Function(c) c.Dispensary.Drugs)).Include(Function(e) e.Bags).Include(Function(f) f.UserWards).Include(Function(g) g.UserWards.Select(Function(h) h.PTSUser)).Include(Function(i) i.WardGroups).Include(Function(j) j.Drugs).Include(Function(k) k.Drugs.Select(Function(drd) drd.Drug)).FirstOrDefault()
        Else
            result = Me.Wards.Where(Function(w) w.WardID = id).Include(Function(a) a.Dispensaries).Include(Function(b) b.Dispensaries.Select(Function(c) c.Dispensary.Drugs)).Include(Function(e) e.Bags).Include(Function(f) f.UserWards).Include(Function(g) g.UserWards.Select(Function(h) h.PTSUser)).Include(Function(i) i.WardGroups).FirstOrDefault()
        End If
        Return result
    End Function

    Public Function GetWardFromEprescribingId(EprescribingID As String) As Ward
        ' Loads the same graph as GetWard with loadDrugs true, but keyed on EPrescribingID.
        Return Me.Wards.Where(Function(w) w.EPrescribingID = EprescribingID).Include(Function(a) a.Dispensaries).Include(Function(b) b.Dispensaries.Select(Function(d) d.Dispensary.Drugs)).Include(Function(e) e.Bags).Include(Function(f) f.UserWards).Include(Function(g) g.UserWards.Select(Function(h) h.PTSUser)).Include(Function(i) i.WardGroups).Include(Function(j) j.Drugs).Include(Function(k) k.Drugs.Select(Function(drd) drd.Drug)).FirstOrDefault()
    End Function

    Public Function GetWardFromEprescribingIdforAPI(EprescribingID As String) As Ward
        ' Leaves out user wards and ward drugs, so those navigation properties are not
        ' eager-loaded here.
        Return Me.Wards.Where(Function(w) w.EPrescribingID = EprescribingID).Include(Function(a) a.Dispensaries).Include(Function(b) b.Dispensaries.Select(Function(d) d.Dispensary.Drugs)).Include(Function(e) e.Bags).Include(Function(i) i.WardGroups).FirstOrDefault()
    End Function


    Public Function GetWards() As IEnumerable(Of Ward)
        ' Sorted by Description, with each dispensary link's Dispensary loaded but not its drugs.
        Return Wards.OrderBy(Function(w) w.Description).Include(Function(a) a.Dispensaries).Include(Function(b) b.Dispensaries.Select(Function(a1) a1.Dispensary)).Include(Function(i1) i1.WardGroups).ToList
    End Function
#End Region


End Class
