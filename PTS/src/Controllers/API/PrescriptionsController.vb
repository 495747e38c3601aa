Imports System.Web.Http
Imports System.Web.Http.Description
Imports System.Data.SqlClient
Imports System.Data
Imports Elmah
Imports PagedList
Imports PTSModels
Imports System.Net.Http

Namespace Controllers.API
    Partial Public Class PrescriptionsController
        Inherits System.Web.Http.ApiController

        <Route("api/prescriptions/HelloWorld")>
        <HttpGet()>
        Function HelloWorld() As PTSAPIResponse
            Return New PTSAPIResponse With {.Prescription = Nothing, .ResponseText = "Version: " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString & ", ServerDateTime: " & DateTime.Now}
        End Function


        <Route("api/prescriptions/GetPrescriptions")>
        <System.Web.Http.Authorize>
        Function GetPrescriptions(ByVal userViewID As Integer, ByVal userId As String, Optional page As Integer = 1, Optional forceUpdate As Boolean = False, <FromUri> Optional prescriptionIds As List(Of Integer) = Nothing) As IEnumerable(Of SimplePrescriptionAPI)
            ' The views and claims are the signed-in user's, whatever id the request names.
            userId = Microsoft.AspNet.Identity.IdentityExtensions.GetUserId(HttpContext.Current.User.Identity)

            Using db As New ApplicationDbContext

                Try
                    Dim userView As UserView = db.GetUserView(userId, userViewID)

                    Dim dispensaryStaff As Boolean = db.GetUserClaimValue(db.GetUserDetails(userId), "DISPENSARYSTAFF")

                    Select Case userView.HomepageTab.TabStyle
                        Case HomepageTab.TabStyles.Standard, HomepageTab.TabStyles.DeliveryDisplay, HomepageTab.TabStyles.MobileApp
                            'Note: TabStyles.RegimenGroups are based on Regimens so in this case (like TabStyles.Batches) there is no 'paging' client-side and all records will display on the home screen. This may change in the future but currently only Dispensing on MMR respects the PageSize
                            Dim prescriptions As List(Of SimplePrescriptionAPI) = db.GetPrescriptionsForHomepageTab(userView.HomepageTabID, userId, userView.HomepageTab.TabStyle, forceUpdate, page, IIf(userView.HomepageTab.TabStyle = HomepageTab.TabStyles.MobileApp, 50, 1000))

                            If userView.HomepageTab.ShowRelatedBatches Then
                                If prescriptions.Where(Function(p) Not IsNothing(p.ParentPrescriptionID)).Count > 0 Then
                                    Dim batches As New List(Of SimplePrescriptionAPI)
                                    For Each childPres In prescriptions.Where(Function(p) Not IsNothing(p.ParentPrescriptionID)).ToList
                                        If prescriptions.Where(Function(x) x.PrescriptionId = childPres.ParentPrescriptionID).Count = 0 AndAlso batches.Where(Function(x) x.PrescriptionId = childPres.ParentPrescriptionID).Count = 0 Then
                                            batches.Add(db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(childPres.ParentPrescriptionID), childPres.GroupingProperty, dispensaryStaff))
                                        End If
                                    Next

                                    'Some batches in PTS do not appear on normal user views as the sub-prescriptions associated with the batch have already been 'actioned' fully therefore there is no need to display them however we do need to load batches back onto the homepage if user is currently working on this batch and has recently actioned any sub-prescriptions
                                    If batches.Count > 0 Then prescriptions.AddRange(batches)
                                End If

                                'since we are determining 'related' prescriptions to the homepage based on the grouping property set for the tab, we need to remove ALL regimens from the list (even if there is a child prescripion/s in the list). This is so that we display parent & related records (as required by end users) but regimens without child sub-prescriptions within the list will display after the related items as they technically are not related to the grouping property in this instance.
                                Dim tempPresList As List(Of SimplePrescriptionAPI) = prescriptions.Where(Function(p) IsNothing(p.ParentPrescriptionID)).ToList
                                prescriptions = tempPresList

                                'If tab is regimen tab then also get the child prescriptions assoicated with each regimen
                                For Each tempPres In prescriptions
                                    If db.GetPrescriptionType(tempPres.TypeId).isRegimen Then
                                        For Each p In db.Prescriptions.Where(Function(pres) pres.ParentPrescriptionID = tempPres.PrescriptionId).ToList
                                            tempPres.ChildPrescriptions.Add(db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(p.PrescriptionID), tempPres.GroupingProperty, dispensaryStaff))
                                        Next
                                    End If
                                Next
                            Else
                                'remove sub-prescriptions from list if parent regimen is also in the list, as we do not always wish to show sub-prescriptions separately
                                If prescriptions.Where(Function(p) p.ParentPrescriptionID.HasValue).Count > 0 Then
                                    For i As Integer = 0 To prescriptions.Count - 1
                                        If Not IsNothing(prescriptions(i).ParentPrescriptionID) Then
                                            prescriptions(i) = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(prescriptions(i).PrescriptionId), prescriptions(i).GroupingProperty, dispensaryStaff)
                                        End If
                                    Next
                                End If
                            End If

                            'Update: Now on mobile prescription list screen (as of version 2.3.4 of mobile) there is a Load more button which will load in a view for each page so if we have a pagedlist of select the building layout type of 'Calling Screen' this will always mean that the page index will always be 1 as the results from the ToPagedList extension method extract that page from the set of results that pass through the method.
                            'Because stored procedures now return FULL list of results to the server method the ToPagedList extension method needs to be set to page 1 of the total bulk of results in order to extract ALL results from the original query (rather than the original page 1 of the list only)

                            If userView.HomepageTab.TabStyle = HomepageTab.TabStyles.MobileApp Then

                                Dim pagedResults As IPagedList(Of SimplePrescriptionAPI) = prescriptions.ToPagedList(1, 50)
                                Return pagedResults
                            Else
                                Dim pagedResults As IPagedList(Of SimplePrescriptionAPI) = prescriptions.ToPagedList(1, 1000)
                                Return pagedResults
                            End If
                        Case HomepageTab.TabStyles.OnScreenScanner
                            Return Nothing
                        Case HomepageTab.TabStyles.DispensaryDisplay, HomepageTab.TabStyles.ExternalDisplay
                            Dim nonAALerts As List(Of SimplePrescriptionAPI) = db.GetPrescriptionsForHomepageTab(userView.HomepageTabID, userId, userView.HomepageTab.TabStyle, forceUpdate, 1, 1000)
                            Dim prescriptions As New List(Of SimplePrescriptionAPI)
                            Dim batches As New List(Of SimplePrescriptionAPI)

                            If Not IsNothing(nonAALerts) Then
                                Dim currentBatch As String = ""
                                Dim currentPres As SimplePrescriptionAPI = Nothing

                                If Not IsNothing(prescriptionIds) Then prescriptionIds.AddRange(nonAALerts.Select(Function(i) i.PrescriptionId))

                                For i As Integer = 0 To nonAALerts.Count - 1
                                    currentPres = nonAALerts(i)

                                    Dim groupHeader As String = currentPres.GroupHeader
                                    Dim batchCount1 As Integer = nonAALerts.Where(Function(p) p.GroupHeader = groupHeader AndAlso Not p.Status = Prescription.PrescriptionStatus.Cancelled AndAlso Not p.IsRedispense AndAlso p.TypeCode = "S.4A").Count
                                    Dim batchCount1A As Integer = nonAALerts.Where(Function(p) p.GroupHeader = groupHeader AndAlso Not p.Status = Prescription.PrescriptionStatus.Cancelled AndAlso Not p.IsRedispense AndAlso p.TypeCode = "S.100").Count
                                    Dim batchCount1B As Integer = nonAALerts.Where(Function(p) p.GroupHeader = groupHeader AndAlso Not p.Status = Prescription.PrescriptionStatus.Cancelled AndAlso p.IsRedispense AndAlso p.TypeCode = "S.4A").Count
                                    Dim batchCount2 As Integer = nonAALerts.Where(Function(p) p.GroupHeader = groupHeader AndAlso Not p.Status = Prescription.PrescriptionStatus.Cancelled AndAlso p.IsRedispense AndAlso p.IsFitNote).Count
                                    Dim batchCount3 As Integer = nonAALerts.Where(Function(p) p.GroupHeader = groupHeader AndAlso p.Status = Prescription.PrescriptionStatus.Cancelled).Count
                                    Dim batchNumberOfPrescriptionsNew1 As Integer = nonAALerts.Where(Function(p) p.GroupHeader = groupHeader AndAlso Not p.Status = Prescription.PrescriptionStatus.Cancelled AndAlso Not p.IsRedispense AndAlso p.TypeCode = "S.4A").Select(Function(p) p.NoOfItems).Sum
                                    Dim batchNumberOfPrescriptionsNew1A As Integer = nonAALerts.Where(Function(p) p.GroupHeader = groupHeader AndAlso Not p.Status = Prescription.PrescriptionStatus.Cancelled AndAlso Not p.IsRedispense AndAlso p.TypeCode = "S.100").Select(Function(p) p.NoOfItems).Sum
                                    Dim batchNumberOfPrescriptionsNew1B As Integer = nonAALerts.Where(Function(p) p.GroupHeader = groupHeader AndAlso Not p.Status = Prescription.PrescriptionStatus.Cancelled AndAlso p.IsRedispense AndAlso p.TypeCode = "S.4A").Select(Function(p) p.NoOfItems).Sum
                                    Dim batchNumberOfPrescriptionsNew2 As Integer = nonAALerts.Where(Function(p) p.GroupHeader = groupHeader AndAlso Not p.Status = Prescription.PrescriptionStatus.Cancelled AndAlso p.IsRedispense AndAlso p.IsFitNote).Select(Function(p) p.NoOfItems).Sum
                                    Dim batchNumberOfPrescriptionsNew3 As Integer = nonAALerts.Where(Function(p) p.GroupHeader = groupHeader AndAlso p.Status = Prescription.PrescriptionStatus.Cancelled).Select(Function(p) p.NoOfItems).Sum
                                    Dim headerLastActivity As TimeSpan = db.GetAverageWaitForHomepageTabHeader(userView.UserViewID, groupHeader, db.GetUserDetails(userId).UserDispensaries.Where(Function(d) d.isDefault).Select(Function(d) d.Dispensary.AvgWaitLastHourOnly).FirstOrDefault)

                                    Dim groupHeaderString As String = String.Join("|", {batchCount1.ToString, batchCount1A.ToString, batchCount1B.ToString, batchCount2.ToString, batchCount3.ToString, batchNumberOfPrescriptionsNew1.ToString, batchNumberOfPrescriptionsNew1A.ToString, batchNumberOfPrescriptionsNew1B.ToString, batchNumberOfPrescriptionsNew2.ToString, batchNumberOfPrescriptionsNew3.ToString, headerLastActivity.ToString})
                                    If prescriptions.Count Mod 22 = 0 Then
                                        prescriptions.Add(New SimplePrescriptionAPI With {.PatientDescription = currentPres.GroupHeader, .TypeDescription = "*Header1*", .LastActivity = groupHeaderString})
                                        prescriptions.Add(New SimplePrescriptionAPI With {.PatientDescription = currentPres.GroupHeader, .TypeDescription = "*Header2*"})

                                        currentBatch = currentPres.GroupHeader
                                    End If

                                    If Not currentPres.GroupHeader = currentBatch Then

                                        If Not currentBatch = "" Then
                                            'add in blank rows for normal page previews if we need to
                                            If prescriptions.Where(Function(p) p.TypeDescription = "*Blank*").Count Mod 2 <> 0 Then prescriptions.Add(New SimplePrescriptionAPI With {.PatientDescription = "", .TypeDescription = "*Blank*"})
                                        End If

                                        prescriptions.Add(New SimplePrescriptionAPI With {.PatientDescription = currentPres.GroupHeader, .TypeDescription = "*Header1*", .LastActivity = groupHeaderString})
                                        prescriptions.Add(New SimplePrescriptionAPI With {.PatientDescription = currentPres.GroupHeader, .TypeDescription = "*Header2*"})

                                        If prescriptions.Count Mod 22 = 0 Then
                                            prescriptions.Add(New SimplePrescriptionAPI With {.PatientDescription = currentPres.GroupHeader, .TypeDescription = "*Header1*", .LastActivity = groupHeaderString})
                                            prescriptions.Add(New SimplePrescriptionAPI With {.PatientDescription = currentPres.GroupHeader, .TypeDescription = "*Header2*"})
                                        End If

                                        prescriptions.Add(currentPres)
                                        currentBatch = currentPres.GroupHeader
                                    Else
                                        prescriptions.Add(currentPres)
                                    End If
                                Next

                                Dim pagedResults As IPagedList(Of SimplePrescriptionAPI) = prescriptions.ToPagedList(page, 22)
                                Return pagedResults

                            End If

                            Return Nothing
                        Case HomepageTab.TabStyles.TempReport
                            Return db.GetPrescriptionsForHomepageTab(userView.HomepageTabID, userId, userView.HomepageTab.TabStyle, forceUpdate, 1, 50).ToPagedList(1, 1000)
                        Case HomepageTab.TabStyles.Report

                            Dim latestPrescriptions As New List(Of SimplePrescriptionAPI)
                            Dim prescriptions As List(Of SimplePrescriptionAPI) = db.GetPrescriptionsForHomepageTab(userView.HomepageTabID, userId, userView.HomepageTab.TabStyle, forceUpdate, 1, 10000).ToList

                            For Each p In prescriptions
                                Dim tempPres As SimplePrescriptionAPI = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(p.PrescriptionId), "", True, userId)
                                tempPres.GroupingProperty = p.GroupingProperty
                                latestPrescriptions.Add(tempPres)
                            Next

                            Dim pagedResults As IPagedList(Of SimplePrescriptionAPI) = latestPrescriptions.ToPagedList(page, 1000)
                            Return pagedResults
                        Case Else
                            Return Nothing
                    End Select
                Catch ex As Exception
                    Try : ErrorSignal.FromCurrentContext.Raise(ex) : Catch : End Try
                    Throw

                End Try

            End Using

            Return Nothing

        End Function


    End Class
End Namespace
