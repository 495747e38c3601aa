' Builds last-hour wait statistics for one user, one entry per dispensary and prescription type.
' The function reads the user and their dispensaries, then does nothing unless the
' SHOWAVGWAITLASTHOUR claim is "True". Staff see only dispensaries they flagged for the homepage.
' For each shown type it loads matching prescriptions and computes the average wait and the
' percentage completed under the type's target.
#Region "Imports"
Imports System.Data
Imports System.Data.Entity
Imports System.Linq
Imports System.Security.Claims
Imports System.Web
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
#End Region
Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

#Region "Stats"

    ''' <summary>
    ''' Returns an empty list when the claim check fails or no prescriptions match; a type with zero
    ''' matches gets no entry.
    ''' </summary>
    Function GetAverageWaitLastHourChartsForUser(UserID As String) As List(Of AvgWaitLastHourChart)
        Dim _items As New List(Of AvgWaitLastHourChart)
        Dim _aw As AvgWaitLastHourChart

        Dim userDetails As PTSUser = GetUserDetails(UserID, False)
        Dim dispensaryList As List(Of Dispensary) = GetDispensaryListForUser(UserID).ToList

        Dim _totalWithinAverage As Long = 0
        'Loop through each dispensary that the user has access to and can see
        If GetUserClaimValue(userDetails, "SHOWAVGWAITLASTHOUR") = "True" Then
            For Each _d In dispensaryList
                'Does this dispensary show on the homepage?
                Dim showDispensary As Boolean = True
                ' For staff, FirstOrDefault yields False when no UserDispensaries row links this
                ' user and dispensary, which hides the dispensary.
                If GetUserClaimValue(userDetails, "DISPENSARYSTAFF") = "True" Then
                    'Yes, only show selected dispensaries if the user is staff
                    showDispensary = userDetails.UserDispensaries.Where(Function(i) i.PTSUserId = UserID And i.DispensaryId = _d.DispensaryID).Select(Function(d) d.displayOnHomepage).FirstOrDefault
                Else
                    'if the user is not staff then show every dispensary
                    showDispensary = True
                End If
                If showDispensary = True Then
                    'Loop through every active prescription type shown on the homepage stats
                    For Each pt In _d.PrescriptionTypes.Where(Function(p) p.Active = True And p.ShowOnHomepageStats = True).ToList
                        _aw = New AvgWaitLastHourChart With {.DispensaryId = _d.DispensaryID, .dispensary = _d}
                        _aw.PrescriptionTypeId = pt.PrescriptionTypeID
                        _aw.prescriptionType = pt
                        ' Keeps prescriptions started after today's midnight and completed within
                        ' the last 60 minutes, with status 3 to 7; the DbFunctions calls run in
                        ' the database query.
                        Dim _pres As List(Of Prescription) = Prescriptions.Where(Function(p) p.PrescriptionTypeId = pt.PrescriptionTypeID And p.DispensaryId = _d.DispensaryID And p.Started.Value > DbFunctions.TruncateTime(Date.Now) And p.Completed.Value > DbFunctions.AddMinutes(Date.Now, -60) And (p.Status = 3 Or p.Status = 4 Or p.Status = 5 Or p.Status = 6 Or p.Status = 7)).Select(Function(p) p).ToList
                        If Not IsNothing(_pres) Then
                            If _pres.Count > 0 Then
                                ' Waits are whole minutes from Started to Completed, and Average
                                ' returns a Double.
                                _aw.AvgWaitMins = _pres.Select(Function(p) DateDiff(DateInterval.Minute, p.Started.Value, p.Completed.Value)).Average
                                _aw.AvgWaitPrescriptions = _pres.Count
                                ' The counter is declared outside the loops, so it must be reset
                                ' for each prescription type.
                                _totalWithinAverage = 0
                                For Each _p In _pres
                                    Dim withinTime As Long = 0

                                    withinTime = DateDiff(DateInterval.Minute, _p.Started.Value, _p.Completed.Value)


                                    ' The comparison is strict: with a 20-minute target, a
                                    ' 20-minute wait does not count.
                                    If withinTime < _p.PrescriptionType.TargetCompletionMins Then
                                        _totalWithinAverage += 1
                                    End If
                                Next
                                ' For example, 3 of 4 on target gives (3 / 4) * 100 = 75.
                                _aw.PercentOnTarget = (_totalWithinAverage / _pres.Count) * 100
                                _items.Add(_aw)
                            End If
                        End If
                    Next
                End If
            Next
        End If

        Return _items
    End Function

#End Region
End Class
