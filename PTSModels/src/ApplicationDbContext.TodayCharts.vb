' Builds a user's homepage "today" figures on the Entity Framework context: counts of
' prescriptions completed today for each dispensary, followed by status messages, and average-wait
' charts for each dispensary. Both user-facing methods first load the user through GetUserDetails
' and then read that user's claims to decide what to include. The DISPENSARYSTAFF claim selects
' staff-specific behaviour: which dispensaries are shown and which message type is fetched. Each
' call builds and returns a new list and keeps no state between calls.
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.Data.Entity
Imports Newtonsoft.Json
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Web
Imports System.Data.Entity.Infrastructure

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Flattens the prescription types of every requested dispensary and removes duplicates, so a
    ''' type shared by several dispensaries appears once; an empty id list gives an empty result.
    ''' </summary>
    Public Function GetPrescriptionTypeListForDispensaries(DispensaryIds As List(Of Integer)) As IEnumerable(Of PrescriptionType)
        Return (From d In Me.Dispensaries,
                                    p In d.PrescriptionTypes
                                    Where DispensaryIds.Contains(d.DispensaryID)
                    Select p).Distinct.ToList()
    End Function

    Public Function GetCompletedPrescriptionCountForUser(UserID As String) As List(Of KeyValuePair(Of String, Integer))

        Dim completedCounts As New List(Of KeyValuePair(Of String, Integer))
        Dim counter As Integer = 0

        Dim user As PTSUser = Me.GetUserDetails(UserID, False)

        Dim dispensaryList As List(Of Dispensary) = Nothing

        ' The count section runs only when the SHOWCOMPLETEDCOUNT claim's value is exactly "True";
        ' otherwise dispensaryList stays Nothing and only message entries are returned.
        If user.Claims.Where(Function(c) c.ClaimType = "SHOWCOMPLETEDCOUNT").Select(Function(c) c.ClaimValue).FirstOrDefault = "True" Then

            If Me.GetUserClaimValue(user, "DISPENSARYSTAFF") = "True" Then
                dispensaryList = user.UserDispensaries.Where(Function(b) b.displayOnHomepage = True).Select(Function(b) b.Dispensary).Distinct().ToList()
            Else
                ' With no default ward, FirstOrDefault yields 0, so the query below looks for ward
                ' id 0.
                Dim wardId As Integer = user.UserWards.Where(Function(w) w.IsDefault = True).Select(Function(w) w.WardID).FirstOrDefault
                dispensaryList = (From wd In Me.WardDispensaries
                                Where wd.WardID = wardId
                                Select wd.Dispensary).ToList

            End If

        End If

        If Not IsNothing(dispensaryList) Then

            For Each currentDispensary In dispensaryList

                ' TruncateTime is translated into SQL, so this counts prescriptions completed
                ' after midnight of the server's current day.
                counter = (From p In Me.Prescriptions
                           Where p.DispensaryId = currentDispensary.DispensaryID And
                           p.Completed > DbFunctions.TruncateTime(Date.Now)
                           ).Count

                ' "*CLOSED*" is appended to the label of a closed dispensary so the caller can
                ' flag it; the value is today's count.
                completedCounts.Add(New KeyValuePair(Of String, Integer)(currentDispensary.Description & IIf(currentDispensary.IsOpen = False, "*CLOSED*", ""), counter))

            Next

        End If

        Dim messages As List(Of StatusScreenMessage)
        If Me.GetUserClaimValue(user, "DISPENSARYSTAFF") = "True" Then
            messages = Me.GetMessagesForUser(UserID, StatusScreenMessage.MessageTypes.Staff, False)
        Else
            messages = Me.GetMessagesForUser(UserID, StatusScreenMessage.MessageTypes.External, False)
        End If

        ' counter is not reset, so message entries carry increasing numbers instead of counts. For
        ' example, if the last dispensary counted 5, two messages get 6 and 7; with no
        ' dispensaries they get 1 and 2.
        If Not IsNothing(messages) AndAlso messages.Count > 0 Then

            For Each msg In messages
                counter = counter + 1
                completedCounts.Add(New KeyValuePair(Of String, Integer)(msg.MessageText & "*MESSAGE*", counter))
            Next

        End If

        Return completedCounts

    End Function

    Public Function GetAverageWaitTodayChartsForUser(UserID As String) As List(Of AvgWaitTodayChart)

        Dim avgTodayCharts As New List(Of AvgWaitTodayChart)
        Dim waitChart As AvgWaitTodayChart

        Dim user As PTSUser = Me.GetUserDetails(UserID, False)
        Dim dispensaryList As List(Of Dispensary) = Me.GetDispensaryListForUser(UserID).ToList

        ' The claim string is used directly as the condition, relying on Visual Basic's conversion
        ' of strings to Boolean.
        If Me.GetUserClaimValue(user, "SHOWAVGWAITTODAY") Then

            For Each currentDispensary In dispensaryList

                Dim include As Boolean = True

                If Me.GetUserClaimValue(user, "DISPENSARYSTAFF") = "True" Then
                    ' A dispensary is excluded when the user's link to it has displayOnHomepage
                    ' False. It is also excluded when no link exists, because FirstOrDefault then
                    ' yields False.
                    If user.UserDispensaries.Where(Function(d) d.DispensaryID = currentDispensary.DispensaryID).Select(Function(d) d.displayOnHomepage).FirstOrDefault = False Then
                        include = False
                    End If
                Else 'wardstaff not currently restricted from seeing anything
                    include = True
                End If

                If include Then


                    waitChart = New AvgWaitTodayChart() With {.DispensaryId = currentDispensary.DispensaryID, .dispensary = currentDispensary}

                    ' Above six active homepage types, all are merged into one black series with
                    ' PrescriptionTypeID 0, and that 0 is passed to
                    ' GetAvgWaitInHourForPrescriptionType.
                    If currentDispensary.PrescriptionTypes.Where(Function(pt) pt.Active = True And pt.ShowOnHomepageStats = True).Count > 6 Then
                        'no point in having 8 lines on 1 graph, combine and reduce to 1 line

                        Dim combinedType As New PrescriptionType With {.PrescriptionTypeID = 0, .Description = My.Resources.DisplayResources.AllPrescriptionTypes, .Colour = "000000"}
                        waitChart.prescriptionTypes.Add(combinedType)

                        Dim dataItems As New List(Of Integer)

                        ' One value per label, so each dataset lines up by index with the chart's
                        ' labels.
                        For Each lbl In waitChart.LabelsList
                            dataItems.Add(GetAvgWaitInHourForPrescriptionType(combinedType.PrescriptionTypeID, currentDispensary.DispensaryID, lbl))
                        Next

                        waitChart.datasets.Add(dataItems)


                    Else

                        ' Each type becomes its own series; prescriptionTypes and datasets grow
                        ' together, so entry i of one belongs to entry i of the other.
                        For Each pt In currentDispensary.PrescriptionTypes.Where(Function(t) t.Active = True And t.ShowOnHomepageStats = True).ToList

                            waitChart.prescriptionTypes.Add(pt)

                            Dim dataItems As New List(Of Integer)

                            For Each lbl In waitChart.LabelsList
                                dataItems.Add(GetAvgWaitInHourForPrescriptionType(pt.PrescriptionTypeID, currentDispensary.DispensaryID, lbl))
                            Next

                            waitChart.datasets.Add(dataItems)

                        Next

                    End If

                    avgTodayCharts.Add(waitChart)

                End If

            Next

        End If

        Return avgTodayCharts

    End Function

End Class
