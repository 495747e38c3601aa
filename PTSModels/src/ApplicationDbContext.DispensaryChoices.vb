' Adds the printer, drug, user and audit tables to the Entity Framework context, plus helpers that
' list the records a dispensary or ward is not yet linked to. Each helper loads the whole target
' table, then the records already linked through the dispensary's or ward's navigation collection,
' and keeps only the ones not linked. Any exception makes a helper return Nothing rather than an
' empty list, so callers must check for Nothing. The helpers share the context, so linked records
' and the full table come back as the same tracked instances.
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.Data.Entity

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)


#Region "Data Sets"





    Public Property Printers() As DbSet(Of Printer)

    ''' <summary>
    ''' DispensaryPrinters is a mapping table between Dispensary and Printer.
    ''' </summary>
    ''' <returns></returns>
    Public Property DispensaryPrinters() As DbSet(Of DispensaryPrinter)

    Public Property Drugs() As DbSet(Of Drug)

#End Region

#Region "Helper functions"

    ''' <summary>
    ''' Example: printers A, B and C exist and dispensary 5 maps only B, so the result is A and C.
    ''' An unknown id or a dispensary with no mappings finds nothing linked, so every printer comes
    ''' back.
    ''' </summary>
    Public Function getRemainingPrintersForDispensary(DispensaryId As Integer) As IEnumerable(Of Printer)
        Try
            ' Both lists are read into memory here, and the set difference is worked out in memory
            ' rather than in the database.
            Dim allPrinters = Printers.ToList()

            ' Printers already mapped to this dispensary
            Dim assignedPrinters = (From d In Dispensaries From p In d.DispensaryPrinters Where d.DispensaryID = DispensaryId Select p.Printer).ToList()
            Dim remainingPrinters As List(Of Printer)

            If assignedPrinters Is Nothing Then
                remainingPrinters = allPrinters
            Else
                ' Contains uses the entities' equality. It matches only because the context hands
                ' back the same Printer instance for both queries.
                remainingPrinters = allPrinters.Where(Function(x) Not assignedPrinters.Contains(x)).ToList()
            End If

            Return remainingPrinters
        Catch ex As Exception
            ' A failed query returns Nothing, not an empty list.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works like the printer helper, but the dispensary's Drugs collection holds mapping rows, so
    ''' the query takes each row's Drug.
    ''' </summary>
    Public Function getRemainingDrugsForDispensary(DispensaryId As Integer) As IEnumerable(Of Drug)
        Try
            Dim allDrugs = Drugs.ToList()

            ' Drugs already mapped to this dispensary
            Dim assignedDrugs = (From d In Dispensaries From p In d.Drugs Where d.DispensaryID = DispensaryId Select p.Drug).ToList()
            Dim remainingDrugs As List(Of Drug)

            If assignedDrugs Is Nothing Then
                remainingDrugs = allDrugs
            Else
                remainingDrugs = allDrugs.Where(Function(x) Not assignedDrugs.Contains(x)).ToList()
            End If

            Return remainingDrugs
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as the dispensary version, but it reads the ward's Drugs mapping rows instead.
    ''' </summary>
    Public Function getRemainingDrugsForWard(WardId As Integer) As IEnumerable(Of Drug)
        Try
            Dim allDrugs = Drugs.ToList()

            ' Drugs already mapped to this ward
            Dim assignedDrugs = (From w In Wards From p In w.Drugs Where w.WardID = WardId Select p.Drug).ToList()
            Dim remainingDrugs As List(Of Drug)

            If assignedDrugs Is Nothing Then
                remainingDrugs = allDrugs
            Else
                remainingDrugs = allDrugs.Where(Function(x) Not assignedDrugs.Contains(x)).ToList()
            End If

            Return remainingDrugs
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' PrescriptionTypes on a dispensary holds the types themselves, so the query selects them
    ''' directly, with no mapping row in between.
    ''' </summary>
    Public Function getRemainingPrescriptionTypesForDispensary(DispensaryId As Integer) As IEnumerable(Of PrescriptionType)
        Try
            Dim allPrescriptionTypes = PrescriptionTypes.ToList()

            ' Prescription types already mapped to this dispensary
            Dim assignedPrescriptionTypes = (From d In Dispensaries From p In d.PrescriptionTypes Where d.DispensaryID = DispensaryId Select p).ToList()
            Dim remainingPrescriptionTypes As List(Of PrescriptionType)

            If assignedPrescriptionTypes Is Nothing Then
                remainingPrescriptionTypes = allPrescriptionTypes
            Else
                remainingPrescriptionTypes = allPrescriptionTypes.Where(Function(x) Not assignedPrescriptionTypes.Contains(x)).ToList()
            End If

            Return remainingPrescriptionTypes
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mapped wards are matched on WardID, not on the instance.
    ''' </summary>
    Public Function getRemainingWardsForDispensary(DispensaryId As Integer) As IEnumerable(Of Ward)
        Try
            Dim allWards = Wards.ToList()

            ' Ward mappings already held by this dispensary
            Dim assignedWards = (From d In Dispensaries From p In d.Wards Where d.DispensaryID = DispensaryId Select p).ToList()
            Dim remainingWards As List(Of Ward)

            If assignedWards Is Nothing Then
                remainingWards = allWards
            Else
                ' Any stops at the first matching id. For each ward this is a linear scan of the
                ' mapped list.
                remainingWards = allWards.Where(Function(x) Not assignedWards.Any(Function(wd) wd.WardID = x.WardID)).ToList()
            End If

            Return remainingWards
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


#End Region


#Region "PTS tables - UserAudit, UserDispensary, UserWard, PtsUserPassword"


    Public Property UserDispensaries() As DbSet(Of UserDispensary)

    Public Property UserWards() As DbSet(Of UserWard)

    Public Property UserAudits() As DbSet(Of UserAudit)

    Public Property PTSUserPasswords() As DbSet(Of PTSUserPassword)

    Public Property PTSActiveDirectoryToJobRoleMaps() As DbSet(Of PTSActiveDirectoryToJobRoleMap)
    ''' <summary>
    ''' JobRole is loaded eagerly in the same query. AsNoTracking means the context does not track
    ''' the returned maps, so edits to them are not saved by SaveChanges unless they are attached
    ''' again.
    ''' </summary>
    Public Function GetPTSActiveDirectoryToJobRoleMaps() As List(Of PTSActiveDirectoryToJobRoleMap)
        Return (From ad In PTSActiveDirectoryToJobRoleMaps
                Select ad
                ).Include(Function(a) a.JobRole).AsNoTracking().ToList()
    End Function

#End Region


End Class
