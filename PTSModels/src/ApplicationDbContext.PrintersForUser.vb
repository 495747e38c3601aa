' Extends the Entity Framework identity context with two lookups: a user's wards not yet in a
' given ward group, and the printers a user may print to. Printer selection goes through three
' stages: printers linked through the user's dispensaries, then one default printer for a single
' dispensary, then the first printer by description. Both methods return Nothing on any exception
' instead of throwing, so callers must check for it.
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    Public Function getRemainingWardsForWardGroup(wardGroupId As Integer, userId As String) As IEnumerable(Of Ward)
        Try
            Dim userWards = GetWardListForUser(userId, False)
            Dim exclusions = (From g In WardGroups
                              From w In g.Wards
                              Where g.WardGroupID = wardGroupId
                              Select w).ToList
            If exclusions Is Nothing Then Return userWards
            ' Removes every ward that belongs to the group, so a group with no wards leaves the
            ' user's ward list unchanged.
            Return userWards.Where(Function(w) Not exclusions.Contains(w)).ToList

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    Public Function GetPrintersForUser(UserId As String, Optional iDispensaryId As Integer = -1, Optional iPrescriptionTypeId As Integer = -1) As IEnumerable(Of Printer)
        Try
            Dim printerList As New List(Of Printer)
            ' If a dispensary is specified, only its printers are listed; otherwise all printers of the user's dispensaries
            If iDispensaryId > 0 Then
                ' Distinct keeps a printer only once when it is linked to several of the user's
                ' dispensaries.
                printerList = (From disp In UserDispensaries
                               From p In disp.Dispensary.DispensaryPrinters
                               Where disp.PTSUserId = UserId And disp.DispensaryID = iDispensaryId
                               Select p.Printer).Distinct.ToList
            Else
                printerList = (From disp In UserDispensaries
                               From p In disp.Dispensary.DispensaryPrinters
                               Where disp.PTSUserId = UserId
                               Select p.Printer).Distinct.ToList
            End If

            ' ..if no printers have been returned from UserDispensaries then fall back to the default printers of a dispensary.
            If printerList.Count = 0 Then
                Dim usr As PTSUser = GetUserDetails(UserId, False)
                Dim iDefaultDispensaryId As Integer = -1

                ' With a prescription type, the automated default printer id is used. Without one,
                ' the printer with the lowest PrinterID linked to the dispensary is chosen.
                If iDispensaryId > 0 Then
                    If iPrescriptionTypeId > 0 Then

                        printerList.Add(GetPrinter(PTSHelpers.GetAutomatedDefaultPrinterId(iDispensaryId, iPrescriptionTypeId)))
                    Else
                        printerList.Add((From p In Printers
                                         From d In p.DispensaryPrinters
                                         Where d.DispensaryID = iDispensaryId
                                         Order By p.PrinterID
                                         Select p).FirstOrDefault)
                    End If
                Else
                    ' FirstOrDefault yields 0 when the user has no default ward.
                    iDefaultDispensaryId = (From w In usr.UserWards Where w.IsDefault Select w.WardID).FirstOrDefault
                    ' The next line accepts any ward in that case. For example, default ward 7
                    ' gives the first dispensary of ward 7, while 0 gives the first dispensary of
                    ' any of the user's wards; with none at all, iDispensaryId becomes 0.
                    iDispensaryId = (From a In (From w In usr.UserWards, d In w.Ward.Dispensaries) Where iDefaultDispensaryId = 0 Or a.w.WardId = iDefaultDispensaryId Select a.d.DispensaryID).FirstOrDefault

                    If iPrescriptionTypeId > 0 Then
                        printerList.Add(GetPrinter(PTSHelpers.GetAutomatedDefaultPrinterId(iDispensaryId, iPrescriptionTypeId)))
                    Else

                        printerList.Add((From p In Printers
                                         From d In p.DispensaryPrinters
                                         Where d.DispensaryID = iDispensaryId
                                         Order By p.PrinterID
                                         Select p).FirstOrDefault)
                    End If
                End If
            End If
            ' FirstOrDefault adds Nothing when no printer matched. That entry is swapped for the
            ' first printer ordered by description, which is itself Nothing if there are no
            ' printers.
            If printerList.Count > 0 AndAlso IsNothing(printerList(0)) Then
                printerList.Clear()
                printerList.Add((From p In Printers Select p Order By p.Description).FirstOrDefault)
            End If
            Return printerList
        Catch ex As Exception
            Return Nothing

        End Try

    End Function

End Class
