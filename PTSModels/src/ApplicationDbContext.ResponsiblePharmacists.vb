Imports System.Data.Entity
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.DirectoryServices.AccountManagement


Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    Public Function AddResponsiblePharmacist(resPharm As ResponsiblePharmacist) As PTSAPIResponse

        Dim returnVal As New PTSAPIResponse With {.Prescription = Nothing}

        Try
            ' The current RP is the open record (no Ended) with the highest ID for this
            ' dispensary, so ID order decides which one counts, not Started.
            Dim oldResPharm = ResponsiblePharmacists.Where(Function(rp) rp.DispensaryID = resPharm.DispensaryID And rp.Ended.HasValue = False).OrderByDescending(Function(a) a.ResponsiblePharmacistID).FirstOrDefault
            If IsNothing(oldResPharm) Then
                'No current RP so this RP just starts now

                'Recheck the previous RP - if their record has "started" at the same time or later than the changeover was meant to, probably a misconfigured scan
                Dim recentResPharm = ResponsiblePharmacists.Where(Function(rp) rp.DispensaryID = resPharm.DispensaryID And rp.Ended.HasValue = True).OrderByDescending(Function(a) a.ResponsiblePharmacistID).FirstOrDefault

                ' The comparison is inclusive, so a handover at exactly the previous start time is
                ' rejected too.
                If Not IsNothing(recentResPharm) AndAlso resPharm.Started <= recentResPharm.Started Then
                    returnVal.WasError = True
                    returnVal.ResponseText = $"The time that {GetUserDetails(resPharm.PTSUserID, False).Name} became RP would be before the previous RP's ({GetUserDetails(recentResPharm.PTSUserID, False).Name}) start time ({recentResPharm.Started.ToString("dd/MM/yyyy HH:mm")})"
                    returnVal.ResponseScannerText = returnVal.ResponseText
                    Return returnVal
                End If

                Me.ResponsiblePharmacists.Add(resPharm)
                If Not IsNothing(recentResPharm) AndAlso recentResPharm.Ended.Value > resPharm.Started Then
                    ' This moves the previous record's end time back to the new start only when the
                    ' two periods would overlap. An earlier end time is kept as it was.
                    recentResPharm.Ended = resPharm.Started
                End If
            Else 'There is a current RP record
                'Ensure that the resPharm we are currently changing to has a later start time than the current RP's record start
                If resPharm.Started <= oldResPharm.Started Then
                    returnVal.WasError = True
                    returnVal.ResponseText = $"The time that {GetUserDetails(resPharm.PTSUserID, False).Name} became RP would be before the current RP's ({GetUserDetails(oldResPharm.PTSUserID, False).Name}) start time ({oldResPharm.Started.ToString("dd/MM/yyyy HH:mm")})"
                    returnVal.ResponseScannerText = returnVal.ResponseText
                    Return returnVal
                End If

                'If we are here then the new start RP record starts later than the date that the current RP record was created
                ' All good, so add the new record along with setting the end time of the old RP record to be when the new record started
                Me.ResponsiblePharmacists.Add(resPharm)
                ' Closing the old record at the new start keeps the periods back to back, with no
                ' gap and no overlap.
                oldResPharm.Ended = resPharm.Started
            End If
            ' The new record and the closed old one are saved in one call, so neither change is
            ' stored without the other.
            Me.SaveChanges()
            returnVal.WasError = False
            returnVal.ResponseText = My.Resources.DisplayResources.ResponsiblePharmacistChanged
            returnVal.ResponseScannerText = My.Resources.DisplayResources.ResponsiblePharmacistChangedScanner

        Catch ex As Exception
            ' Any failure, including the save, comes back as an error response with the exception
            ' message instead of being thrown.
            returnVal.WasError = True
            returnVal.ResponseScannerText = My.Resources.DisplayResources.SystemErrorScanner & ex.Message
            returnVal.ResponseText = My.Resources.DisplayResources.SystemError & ex.Message
        End Try
        Return returnVal
    End Function

    Public Sub EndResponsiblePharmacistForDispensary(dispensaryId As Integer, userId As String)
        ' Only the given user's own open record is closed. If someone else is RP, nothing changes,
        ' but the save still runs.
        Dim oldResPharm = ResponsiblePharmacists.Where(Function(rp) rp.DispensaryID = dispensaryId And rp.PTSUserID = userId And rp.Ended.HasValue = False).OrderByDescending(Function(a) a.ResponsiblePharmacistID).FirstOrDefault
        If Not IsNothing(oldResPharm) Then
            oldResPharm.Ended = Date.Now
        End If
        Me.SaveChanges()
    End Sub

    Public Property BarcodeSheets As DbSet(Of BarcodeSheet)
    Public Property BarcodePages As DbSet(Of BarcodePage)
    Public Property BarcodePageElements As DbSet(Of BarcodePageElement)

    Public Function GetBarcodeSheets() As IEnumerable(Of BarcodeSheet)
        Return (From b In BarcodeSheets Select b).ToList
    End Function
    Public Function GetBarcodeSheet(BarcodeSheetId As Integer) As BarcodeSheet
        ' The nested select also loads each page's elements. The result is Nothing when the ID
        ' does not match.
        Return (From b In BarcodeSheets Where b.BarcodeSheetID = BarcodeSheetId Select b).Include(Function(a) a.Pages).Include(Function(b) (From p In b.Pages Select p.PageElements)).FirstOrDefault
    End Function
    Public Function SearchBarcodeSheets(q As String) As IEnumerable(Of KeyValuePair(Of Integer, String))

        ' Both sides are upper-cased so the match ignores case when run in the database. A null q
        ' throws.
        Dim sheets = From b In BarcodeSheets Where b.Description.ToUpper.Contains(q.ToUpper) Select b.BarcodeSheetID, b.Description

        Return sheets.AsEnumerable.Select(Function(s) New KeyValuePair(Of Integer, String)(s.BarcodeSheetID, s.Description)).OrderBy(Function(x) x.Value).Distinct.ToList
    End Function

    Public Function SearchMiscBarcodesForUser(userId As String, q As String) As IEnumerable(Of KeyValuePair(Of String, String))

        ' IndexOf returns 0 for an empty q, so an empty search returns every misc barcode.
        Return GetBarcodeList(userId, BarcodeListTypes.MiscLookup).Where(Function(a) a.Value.IndexOf(q, StringComparison.OrdinalIgnoreCase) > -1).Select(Function(b) New KeyValuePair(Of String, String)(b.Key, b.Value)).OrderBy(Function(x) x.Value).Distinct.ToList

    End Function

End Class
