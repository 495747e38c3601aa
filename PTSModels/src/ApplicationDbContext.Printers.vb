' Extends the Identity-based context with printer queries: a case-insensitive description search
' returning ID/description pairs, a lookup by ID with its dispensary links, a description-ordered
' list, and the dispensaries not yet linked to a printer.
Imports System.Data.Entity
Imports System.Security.Claims
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports PTSModels.Worldpay
Imports PtsModels.MasterData
Imports System.Web.Hosting
Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    Public Function SearchPrintersForUser(ByVal userId As String, ByVal q As String) As IEnumerable(Of KeyValuePair(Of String, String))

        ' Lowercasing both sides makes the match case-insensitive; AsEnumerable lets the pair
        ' projection run in memory.
        Dim search = Printers.Where(Function(a) a.Description.ToLower.Contains(q.ToLower())).Select(Function(a) New With {.PrinterID = a.PrinterID, .Description = a.Description}).AsEnumerable

        ' Distinct drops repeated ID and description pairs, since KeyValuePair compares by both
        ' values.
        Return search _
           .Select(Function(s) New KeyValuePair(Of String, String)(s.PrinterID, s.Description)) _
           .Distinct _
           .ToList()
    End Function

    Public Function GetPrinter(ByVal id As Integer) As Printer
        ' Eager-loads each dispensary link and its dispensary; yields Nothing when no printer has
        ' the ID.
        Dim printer = Me.Printers _
            .Where(Function(p) p.PrinterID = id) _
            .Include(Function(p) p.DispensaryPrinters) _
            .Include(Function(p) p.DispensaryPrinters.Select(Function(a) a.Dispensary)) _
            .FirstOrDefault()

        Return printer
    End Function

    Public Function GetPrinters() As List(Of Printer)
        Return Me.Printers _
            .OrderBy(Function(p) p.Description) _
            .ToList()
    End Function

    Public Function getRemainingDispensariesForPrinter(printerId As Integer) As IEnumerable(Of Dispensary)
        Try
            Dim d = Me.Dispensaries.Select(Function(a) a).ToList()

            Dim l = Me.DispensaryPrinters.Where(Function(p) p.PrinterID = printerId).Select(Function(p) p.Dispensary).ToList()

            ' Dispensaries linked to the printer are removed, so five dispensaries with two linked
            ' leaves three; any exception yields Nothing.
            Return If(l Is Nothing, d, d.Where(Function(x) Not l.Contains(x)).ToList())


        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    Public Property TimelineEvents As DbSet(Of TimelineEvent)

    Public Property PTSAPINotes As DbSet(Of PTSAPINote)

    Public Property ResponsiblePharmacists As DbSet(Of ResponsiblePharmacist)



End Class
