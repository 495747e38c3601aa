Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Common
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Gets list of Activity Radar Charts for the given User ID - needs dispensaries the user has access to, scanning sequences for those dispensaries to create the lists
    ''' ActivityRadarChart type contains : a labels List(Of String), and a datasets List(Of List(Of Integer)) to hold the prescription type infoChart
    ''' </summary>
    Public Function GetActivityRadarChartsForUser(UserID As String) As List(Of ActivityRadarChart)
        Dim ActivityRadarChartList As New List(Of ActivityRadarChart)
        Dim ActivityRadarChart As ActivityRadarChart

        Dim ViewingUser As PTSUser = GetUserDetails(UserID, False)
        Dim DispensaryList As List(Of Dispensary) = GetDispensaryListForUser(UserID).ToList

        ' Any claim value other than "True", including a missing claim, gives an empty list
        ' here, whereas the responsible pharmacist method returns Nothing in the same case.
        If GetUserClaimValue(ViewingUser, "SHOWACTIVITYRADAR") = "True" Then

            For Each disp As Dispensary In DispensaryList
                Dim DisplayDispensary As Boolean = True

                ' Staff only see dispensaries whose user link has displayOnHomepage set. If
                ' the user has no link for this dispensary, FirstOrDefault yields False, so
                ' the dispensary is hidden.
                If GetUserClaimValue(ViewingUser, "DISPENSARYSTAFF") = "True" Then
                    'check whether dispensary is displayed on homepage
                    If Not ViewingUser.UserDispensaries.Where(Function(d) d.DispensaryID = disp.DispensaryID).Select(Function(h) h.displayOnHomepage).FirstOrDefault Then
                        DisplayDispensary = False
                    End If
                Else
                    'if not a dispensary user (i.e. admin or support user) can see all dispensaries regardless and can click through to see list of dispensaries and can select from there, the ones they want to see in their list
                    DisplayDispensary = True
                End If

                If DisplayDispensary Then
                    'is dispensary admin so show activities that haven't been completed
                    ActivityRadarChart = New ActivityRadarChart With {
                        .DispensaryId = disp.DispensaryID, .dispensary = disp
                         }

                    ' Activities come from the scanning sequences of every prescription type
                    ' of this dispensary, keeping only those with ChartOrder above 0. Distinct
                    ' stops an activity shared by several types from producing duplicate
                    ' labels.
                    Dim SortedActivityList = (From a In Dispensaries From b In a.PrescriptionTypes From c In b.PrescriptionTypeScanningSequences
                                              Where a.DispensaryID = disp.DispensaryID
                                              Select c.Activity).Where(Function(f) f.ChartOrder > 0).Distinct.OrderBy(Function(f) f.ChartOrder).ToList

                    ' Each activity gives up to two labels: a "waiting for" label when
                    ' ActivityID is above 1, then a plain label unless Instant. For example,
                    ' activities with ID 1 (not instant), ID 3 (instant) and ID 4 (not
                    ' instant) give four labels: plain 1, waiting 3, waiting 4, plain 4.
                    For Each act In SortedActivityList
                        If act.ActivityID > 1 Then
                            ActivityRadarChart.LabelsList.Add(My.Resources.DisplayResources.WaitingFor & " " & act.Description)
                        End If
                        If Not act.Instant Then
                            ActivityRadarChart.LabelsList.Add(act.Description)
                        End If
                    Next

                    ' With more than six active homepage types, one combined dataset replaces
                    ' the per-type datasets. Six or fewer give one dataset per type. Both
                    ' branches filter on Active and ShowOnHomepageStats.
                    If disp.PrescriptionTypes.Where(Function(p) p.Active = True And p.ShowOnHomepageStats = True).Count > 6 Then
                        'Then collate each prescription type individual infoChart datasets in class 'Set of information',(add to ActivityRadarChart class)
                        Dim Allprestype As New PrescriptionType With {
                                .PrescriptionTypeID = 0, .Description = My.Resources.DisplayResources.AllPrescriptionTypes, .Colour = "000000"}
                        ' This placeholder type, with ID 0 and colour 000000, is the only
                        ' entry in prescriptionTypes in this branch, so datasets holds exactly
                        ' one list.
                        ActivityRadarChart.prescriptionTypes.Add(Allprestype)

                        ' insert activity counts by dispensary
                        Dim prestypeactivitylist As New List(Of Integer)

                        ' This loop must use the same conditions and order as the label loop,
                        ' so that each count lines up with its label by index.
                        For Each act In SortedActivityList
                            'all waiting for occurrences first then aggregate count too
                            If act.ActivityID > 1 Then
                                prestypeactivitylist.Add(GetPresActivityCountForPrescriptionType(Allprestype.PrescriptionTypeID, disp.DispensaryID, act.ActivityID, True))
                            End If
                            'need aggregate row
                            If Not act.Instant Then
                                prestypeactivitylist.Add(GetPresActivityCountForPrescriptionType(Allprestype.PrescriptionTypeID, disp.DispensaryID, act.ActivityID, False))
                            End If
                        Next
                        'add the collection of counts to the datasets section
                        ActivityRadarChart.datasets.Add(prestypeactivitylist)
                    Else
                        'Then collate each prescription type individual infoChart datasets in class 'Set of information',(add to ActivityRadarChart class)
                        For Each prestype In disp.PrescriptionTypes.Where(Function(a) a.ShowOnHomepageStats = True And a.Active = True)
                            ActivityRadarChart.prescriptionTypes.Add(prestype)

                            ' insert activity counts by dispensary
                            Dim prestypeactivitylist As New List(Of Integer)

                            ' This loop keeps the same conditions and order as the label loop,
                            ' so every dataset is as long as LabelsList.
                            For Each act In SortedActivityList
                                'all waiting for occurrences first then aggregate count too
                                If act.ActivityID > 1 Then
                                    prestypeactivitylist.Add(GetPresActivityCountForPrescriptionType(prestype.PrescriptionTypeID, disp.DispensaryID, act.ActivityID, True))
                                End If
                                'need aggregate row
                                If Not act.Instant Then
                                    prestypeactivitylist.Add(GetPresActivityCountForPrescriptionType(prestype.PrescriptionTypeID, disp.DispensaryID, act.ActivityID, False))
                                End If
                            Next
                            'add the collection of counts to the datasets section
                            ActivityRadarChart.datasets.Add(prestypeactivitylist)
                        Next
                    End If

                    ' The chart is added even when no prescription type qualifies. In that
                    ' case it has labels but no datasets.
                    ActivityRadarChartList.Add(ActivityRadarChart)
                End If
            Next
        End If

        Return ActivityRadarChartList
    End Function


    ''' <summary>
    ''' Puts the user's current responsible pharmacist into an array - can then be displayed under NHS name bar or in a speech bubble
    ''' </summary>
    Public Function GetCurrentResponsiblePharmacistsForUser(UserID As String) As List(Of ResponsiblePharmacist)

        Dim ViewingUser = GetUserDetails(UserID, False)
        Dim DispensaryList As List(Of Dispensary) = GetDispensaryListForUser(UserID).ToList
        ' Returns Nothing, not an empty list, when the claim is not "True", so callers must
        ' check for Nothing.
        If GetUserClaimValue(ViewingUser, "SHOWRESPONSIBLE") = "True" Then

            If Not IsNothing(DispensaryList) Then
                Dim RespPharmacistList As New List(Of ResponsiblePharmacist)

                For Each disp In DispensaryList

                    Dim DisplayDispensary As Boolean = True

                    If GetUserClaimValue(ViewingUser, "DISPENSARYSTAFF") = "True" Then
                        'check whether dispensary is displayed on homepage
                        If Not ViewingUser.UserDispensaries.Where(Function(d) d.DispensaryID = disp.DispensaryID).Select(Function(h) h.displayOnHomepage).FirstOrDefault Then
                            DisplayDispensary = False
                        End If
                    Else
                        'if not a dispensary user (i.e. admin or support user) can see all dispensaries regardless and can click through to see list of dispensaries and can select from there, the ones they want to see in their list
                        DisplayDispensary = True
                    End If

                    If DisplayDispensary Then
                        Dim respdisp As New ResponsiblePharmacist
                        respdisp.ViewingUser = ViewingUser
                        ' Only entries with no Ended value count as current. If several are
                        ' open, the highest ResponsiblePharmacistID wins.
                        Dim gotrp = ResponsiblePharmacists.Where(Function(rp) rp.DispensaryID = disp.DispensaryID And rp.Ended.HasValue = False).OrderByDescending(Of Integer)(Function(a) a.ResponsiblePharmacistID).FirstOrDefault

                        If Not IsNothing(gotrp) Then
                            With respdisp
                                .DispensaryID = gotrp.DispensaryID
                                .Dispensary = GetDispensary(gotrp.DispensaryID)
                                .PTSUserID = gotrp.PTSUserID
                                .PTSUser = gotrp.PTSUser
                                .Started = gotrp.Started
                            End With
                        Else
                            ' With no current pharmacist, an entry is still added with only
                            ' the dispensary set. PTSUserID, PTSUser and Started keep their
                            ' defaults.
                            With respdisp
                                .DispensaryID = disp.DispensaryID
                                .Dispensary = disp
                            End With
                        End If
                        RespPharmacistList.Add(respdisp)
                    End If
                Next
                Return RespPharmacistList
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

End Class
