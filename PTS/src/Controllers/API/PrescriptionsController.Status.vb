Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports PTS.Authentication
Imports PTS.Services
Imports PTSModels
Imports System.Web.Http.Description

Namespace Controllers.API
    Partial Public Class PrescriptionsController
        Inherits ApiController


        ''' <summary>
        ''' Get Prescription Scanning status check security field
        ''' </summary>
        ''' <param name="prescriptionId">Prescription Id</param>
        <Route("api/prescriptions/GetSecurityCheckFieldForPrescription")>
        Public Function GetSecurityCheckFieldForPrescription(prescriptionId As Integer) As PTSAPIResponse
            ' The context lives for the whole action because the prescription's Patients and
            ' PrescriptionType navigation properties are read after the lookup.
            Using dbContext = New ApplicationDbContext()
                ' A Nothing result leads to the unknown-prescription response at the end, which is
                ' the only branch that sets ResponseScannerText to a scanner message.
                Dim prescription = dbContext.GetPrescriptionDetails(prescriptionId)
                Dim validationFieldNme = ""
                Dim returnValue = ""
                Dim securityField = ""
                ' The security value is always read from Patients(0), so the prescription must
                ' have exactly one linked patient; no patient list, zero patients or several
                ' patients all give the uncheckable response.
                If Not IsNothing(prescription) Then
                    If IsNothing(prescription.Patients) Then
                        Return New PTSAPIResponse() With {
                            .Prescription = Nothing,
                            .ResponseText = My.Resources.DisplayResources.StatusUncheckable,
                            .WasError = True
                        }
                    ElseIf prescription.Patients.Count <> 1 Then
                        Return New PTSAPIResponse() With {
                            .Prescription = Nothing,
                            .ResponseText = My.Resources.DisplayResources.StatusUncheckable,
                            .WasError = True
                        }
                    End If
                    ' Any exception while reading the field counts as "cannot check". Examples are
                    ' a Nothing PrescriptionType or a DOB without a value, because Nullable.Value
                    ' throws when empty.
                    Try
                        securityField = prescription.PrescriptionType.PublicStatusCheckSecurityField

                        ' The configured field name picks both the label shown to the caller and
                        ' the patient value used to confirm the check is possible. An unrecognised
                        ' name leaves returnValue empty, which leads to the uncheckable response.
                        Select Case securityField
                            Case "NationalId"
                                ' Labels for the national and local ids come from the application
                                ' settings table; the other labels come from display resources.
                                validationFieldNme = dbContext.GetAppSetting("NATIONALID")
                                returnValue = prescription.Patients(0).NationalID
                            Case "LocalId"
                                validationFieldNme = dbContext.GetAppSetting("LOCALID")
                                returnValue = prescription.Patients(0).LocalID
                            Case "FamilyName"
                                validationFieldNme = My.Resources.DisplayResources.FamilyName
                                returnValue = prescription.Patients(0).FamilyName
                            Case "Mobile"
                                validationFieldNme = My.Resources.DisplayResources.Mobile
                                returnValue = prescription.Patients(0).Mobile
                            Case "EMail"
                                validationFieldNme = My.Resources.DisplayResources.EMail
                                returnValue = prescription.Patients(0).EMail
                            Case "DOB"
                                validationFieldNme = My.Resources.DisplayResources.DOB
                                ' The full date is read here only to prove a DOB exists.
                                ' GetPrescriptionStatus compares against day and month alone.
                                returnValue = prescription.Patients(0).DOB.Value.ToString("dd/MM/yyyy")
                        End Select

                    Catch ex As Exception
                        returnValue = ""
                    End Try
                    ' In Visual Basic a Nothing string compares equal to "", so a patient field
                    ' that is Nothing is treated the same as a blank one and gives the uncheckable
                    ' response.
                    If returnValue = "" Then
                        ' Can't check - file error
                        Return New PTSAPIResponse() With {
                            .Prescription = Nothing,
                            .ResponseText = My.Resources.DisplayResources.StatusUncheckable,
                            .WasError = True
                        }
                    Else
                        ' On success the patient's value is not returned. ResponseScannerText
                        ' carries the raw field key (such as "DOB") and ResponseText the display
                        ' label, so the client knows which value to ask the user for.
                        Return New PTSAPIResponse() With {
                            .Prescription = Nothing,
                            .ResponseScannerText = prescription.PrescriptionType.PublicStatusCheckSecurityField,
                            .ResponseText = validationFieldNme,
                            .WasError = False
                        }
                    End If
                Else
                    Return New PTSAPIResponse() With {
                        .Prescription = Nothing,
                        .ResponseScannerText = My.Resources.DisplayResources.UnknownPrescriptionScanner,
                        .ResponseText = My.Resources.DisplayResources.UnknownPrescription,
                        .WasError = True
                    }
                End If
            End Using
        End Function


        ''' <summary>
        ''' Get prescription status
        ''' </summary>
        ''' <param name="prescriptionId">Prescription Id</param>
        ''' <param name="validation">Validation value</param>
        <Route("api/prescriptions/GetPrescriptionStatus")>
        Public Function GetPrescriptionStatus(prescriptionId As Integer, validation As String) As PTSAPIResponse
            ' Forms the second half of the status check: the client first asks
            ' GetSecurityCheckFieldForPrescription which field to collect, then sends the user's
            ' answer here as validation.
            Using dbContext = New ApplicationDbContext()
                Dim prescription = dbContext.GetPrescriptionDetails(prescriptionId)
                Dim returnValue = ""
                Dim result As New PTSAPIResponse
                Dim securityField = ""
                If Not IsNothing(prescription) Then
                    If IsNothing(prescription.Patients) Then
                        Return New PTSAPIResponse() With {
                            .Prescription = Nothing,
                            .ResponseText = My.Resources.DisplayResources.StatusUncheckable,
                            .WasError = True
                        }
                    ElseIf prescription.Patients.Count <> 1 Then
                        Return New PTSAPIResponse() With {
                            .Prescription = Nothing,
                            .ResponseText = My.Resources.DisplayResources.StatusUncheckable,
                            .WasError = True
                        }
                    End If
                    Try
                        securityField = prescription.PrescriptionType.PublicStatusCheckSecurityField

                        ' Same field mapping as GetSecurityCheckFieldForPrescription, but only the
                        ' patient value is needed here because it is compared with the user's
                        ' answer.
                        Select Case securityField
                            Case "NationalId"
                                returnValue = prescription.Patients(0).NationalID
                            Case "LocalId"
                                returnValue = prescription.Patients(0).LocalID
                            Case "FamilyName"
                                returnValue = prescription.Patients(0).FamilyName
                            Case "Mobile"
                                returnValue = prescription.Patients(0).Mobile
                            Case "EMail"
                                returnValue = prescription.Patients(0).EMail
                            Case "DOB"
                                ' Only day and month are expected. A DOB of 5 March 1980 yields
                                ' "05/03", and "/" is replaced by the current culture's date
                                ' separator.
                                returnValue = prescription.Patients(0).DOB.Value.ToString("dd/MM")
                        End Select

                    Catch ex As Exception
                        returnValue = ""
                    End Try
                    ' The answer must equal the stored value exactly. An empty stored value never
                    ' validates, so an unrecognised field or a missing patient value cannot be
                    ' matched by sending a blank answer. For example, "05/03" passes for the DOB
                    ' above, but "05/03/1980" fails.
                    If returnValue <> "" AndAlso validation = returnValue Then

                        ' The prescription is loaded again and flattened to its simple API shape.
                        ' A Nothing result from that conversion is reported as uncheckable rather
                        ' than OK.
                        Dim returnPrescription = dbContext.GetSimplePrescriptionDetails(dbContext.GetPrescriptionDetails(prescriptionId))
                        If Not IsNothing(returnPrescription) Then
                            Return New PTSAPIResponse() With {
                                .Prescription = returnPrescription,
                                .ResponseText = My.Resources.DisplayResources.OK,
                                .WasError = False
                            }
                        Else
                            Return New PTSAPIResponse() With {
                                .Prescription = Nothing,
                                .ResponseText = My.Resources.DisplayResources.StatusUncheckable,
                                .WasError = True
                            }
                        End If
                    Else
                        ' A wrong answer and an empty stored value both reach this branch and give
                        ' CheckValidationFailed.
                        Return New PTSAPIResponse() With {
                            .Prescription = Nothing,
                            .ResponseText = My.Resources.DisplayResources.CheckValidationFailed,
                            .WasError = True
                        }
                    End If

                Else
                    ' Unlike the field-lookup action, an unknown prescription id here is reported
                    ' as uncheckable, not as an unknown prescription.
                    Return New PTSAPIResponse() With {
                        .Prescription = Nothing,
                        .ResponseText = My.Resources.DisplayResources.StatusUncheckable,
                        .WasError = True
                    }
                End If
            End Using

        End Function


        ''' <summary>
        ''' Print prescription labels
        ''' </summary>
        ''' <param name="prescriptionId">Prescription Id</param>
        ''' <param name="printerId">Printer Id</param>
        <Route("api/prescriptions/PrintPrescription")>
        <HttpGet>
        Public Function PrintPrescription(prescriptionId As Integer, printerId As Integer) As PTSAPIResponse
            ' The label controller is created outside the Try, so only failures after construction
            ' reach the logging handler below.
            Dim labelCtrl As New LabelController
            Try
                Using dbContext = New ApplicationDbContext
                    Dim prescription = dbContext.GetPrescriptionDetails(prescriptionId)
                    ' Nothing here returns a literal message rather than a display resource.
                    If IsNothing(prescription) Then
                        Return New PTSAPIResponse() With {
                            .Prescription = Nothing,
                            .ResponseText = "Invalid Prescription",
                            .WasError = True
                        }
                    End If
                    ' The prescription type's label style selects the label layout. A style not
                    ' listed here prints nothing but still falls through to the OK response.
                    Select Case prescription.PrescriptionType.LabelStyle
                        Case PrescriptionType.LabelStyles.ReqForm
                            ' Every style passes the prescription id as a string and the
                            ' dispensary's UseQRCodes flag. Requisition forms pass "2" as the
                            ' third argument, and normal and CD labels pass "".
                            labelCtrl.PrintLabels(Label.LabelTypes.A4Requisition, CStr(prescriptionId), "2", printerId, prescription.Dispensary.UseQRCodes)
                        Case PrescriptionType.LabelStyles.Normal
                            labelCtrl.PrintLabels(Label.LabelTypes.PrescriptionLabel, CStr(prescriptionId), "", printerId, prescription.Dispensary.UseQRCodes)
                        Case PrescriptionType.LabelStyles.CDForm
                            labelCtrl.PrintLabels(Label.LabelTypes.CDOrder, CStr(prescriptionId), "", printerId, prescription.Dispensary.UseQRCodes)
                        Case PrescriptionType.LabelStyles.Stores
                            Dim itemNumbers As New List(Of Integer)
                            ' Stores labels get one entry per dispensed item of the first patient.
                            ' A count of 3 builds "1,2,3", and a count of 0 skips the loop and
                            ' joins to "". A prescription with no patients throws here and ends in
                            ' the catch.
                            For i As Integer = 1 To prescription.Patients(0).NoOfItemsDispensed
                                itemNumbers.Add(i)
                            Next
                            labelCtrl.PrintLabels(Label.LabelTypes.StoresLabel, CStr(prescriptionId), String.Join(",", itemNumbers), printerId, prescription.Dispensary.UseQRCodes)
                    End Select
                    Return New PTSAPIResponse() With {
                        .Prescription = Nothing,
                        .ResponseText = My.Resources.DisplayResources.OK,
                        .WasError = False
                    }
                End Using
            Catch ex As Exception
                Try
                    ' log error using Elmah
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch e As Exception
                    ' ignore errors from Elmah logging
                End Try
                ' The exception message itself is returned to the caller as ResponseText, with
                ' WasError set.
                Return New PTSAPIResponse() With {
                    .Prescription = Nothing,
                    .ResponseText = ex.Message,
                    .WasError = True
                }
            End Try
        End Function


        ''' <summary>
        ''' Change Prescription Status
        ''' </summary>
        <HttpPost>
        <ApiExplorerSettings(IgnoreApi:=True)>
        Public Function ChangePrescriptionStatus(prescription As PrescriptionWithStatusChangeInfo) As PTSAPIResponse

            Dim eventsCtrl As New EventsController
            ' These two statuses are turned away before any database work, so this action cannot
            ' set them.
            If prescription.Status = PTSModels.Prescription.PrescriptionStatus.Collected Or prescription.Status = PTSModels.Prescription.PrescriptionStatus.WaitingForCollection Then
                Return New PTSAPIResponse() With {
                    .Prescription = Nothing,
                    .ResponseScannerText = "",
                    .ResponseText = My.Resources.DisplayResources.InvalidStatus,
                    .WasError = True
                 }
            End If
            Using dbContext As ApplicationDbContext = New ApplicationDbContext
                ' The user is resolved from the barcode before the Try, and its Id is used at the
                ' final status change.
                Dim user = dbContext.GetSimpleUserDetailsFromBarcode(prescription.UserBarcode)
                Try
                    ' Moving to Incomplete first checks the prescription type's start-trigger
                    ' notes. Any note that asks for free text or a signature blocks the change.
                    If prescription.Status = PTSModels.Prescription.PrescriptionStatus.Incomplete Then
                        Dim freeTextNotes = (From n In dbContext.getNotesForPrescriptionTypeSendTrigger(dbContext.GetPrescriptionDetails(prescription.PrescriptionId).PrescriptionTypeId, PrescriptionTypeNote.SendTriggers.Start)
                            Where n.PromptForFreeText Or n.PromptForSignature).ToList()
                        ' The blocking response carries the current prescription details and
                        ' FreeTextRequired, so the client can collect the note input and submit
                        ' again; no event is recorded and the status is unchanged.
                        If freeTextNotes.Count > 0 Then
                            Dim apiResponse As PTSAPIResponse = New PTSAPIResponse()
                            apiResponse.Prescription = dbContext.GetSimplePrescriptionDetails(dbContext.GetPrescriptionDetails(prescription.PrescriptionId))
                            apiResponse.ResponseText = My.Resources.DisplayResources.FreeTextRequired
                            apiResponse.ResponseScannerText = ""
                            apiResponse.WasError = True
                            Return apiResponse
                        End If

                        ' An event targeting the prescription, dated with the requested status
                        ' date and attributed to the scanned user barcode, is recorded before the
                        ' status changes.
                        Dim theEvent = New PTSAPIEvent With {
                                .activityId = 1,
                                .dateRecorded = prescription.StatusDate,
                                .quantity = 1,
                                .targetId = prescription.PrescriptionId,
                                .targetType = TargetTypes.PRESCRIPTION,
                                .userBarcode = prescription.UserBarcode
                            }
                        Dim evResponse = eventsCtrl.RecordEvent(theEvent)
                        ' If recording the event reports an error, that response is returned as is
                        ' and the status change is not attempted.
                        If evResponse.WasError Then
                            Return evResponse
                        End If
                    End If
                    ' Every status except the two rejected above ends here. EventsController
                    ' applies the change with the resolved user id, the status date and the
                    ' SendTriggerNotes flag, and its response is returned unchanged.
                    Return eventsCtrl.ChangePrescriptionStatus(prescription.PrescriptionId, prescription.Status, user.Id, prescription.StatusDate, prescription.SendTriggerNotes)
                Catch ex As Exception
                    Try
                        ' log error using Elmah
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch e As Exception
                        ' ignore errors from Elmah logging
                    End Try
                    ' The error response includes the prescription as re-read after the failure,
                    ' so the client can show its current state with the message.
                    Dim apiResponse As PTSAPIResponse = New PTSAPIResponse()
                    apiResponse.Prescription = dbContext.GetSimplePrescriptionDetails(dbContext.GetPrescriptionDetails(prescription.PrescriptionId))
                    apiResponse.ResponseScannerText = ""
                    apiResponse.ResponseText = ex.Message
                    apiResponse.WasError = True
                    Return apiResponse
                End Try
            End Using
        End Function


        ''' <summary>
        ''' Change multiple prescription status
        ''' </summary>
        <ApiExplorerSettings(IgnoreApi:=True)>
        <HttpPost>
        Public Function ChangeMultiplePrescriptionStatus(Prescriptions As List(Of PrescriptionWithStatusChangeInfo)) As HttpResponseMessage

            Dim returnValues As New List(Of PTSAPIResponse)

            Try
                ' Items are processed one at a time in list order, each through
                ' ChangePrescriptionStatus. An item that comes back with WasError set does not
                ' stop the items after it.
                For Each x In Prescriptions
                    returnValues.Add(ChangePrescriptionStatus(x))
                Next

                ' Each response is cut down to its text, scanner text and error flag. The
                ' prescription becomes an anonymous object with only PrescriptionId and Status, or
                ' Nothing, and the list order matches the input order.
                Dim responseList = (From r In returnValues Select r.ResponseText, r.ResponseScannerText, r.WasError, Prescription = If(IsNothing(r.Prescription), Nothing, New With {r.Prescription.PrescriptionId, r.Prescription.Status})).ToList
                ' The batch answers 200 even when some items failed, so callers must check
                ' WasError on each entry.
                Return Request.CreateResponse(HttpStatusCode.OK, responseList)
            Catch ex As Exception
                ' Only an exception that escapes a single ChangePrescriptionStatus call reaches
                ' this point. The responses already collected are dropped and a 500 carries the
                ' message.
                Return Request.CreateResponse(HttpStatusCode.InternalServerError, New PTSAPIResponse() With {
                .Prescription = Nothing,
                .ResponseText = ex.Message,
                .WasError = True
            })

            End Try
        End Function


        ''' <summary>
        ''' Add or update cost centre details
        ''' </summary>
        ''' <param name="CostCentre">CostCentre</param>
        <Route("api/prescriptions/AddOrUpdateCostCentreDetails")>
        <HttpPost>
        Public Function AddOrUpdateCostCentreDetails(CostCentre As CostCentre) As PTSAPIResponse
            Try
                Using dbContext = New ApplicationDbContext
                    ' The posted CostCentreID decides the branch: a match updates the stored row,
                    ' and no match inserts the posted object as a new row.
                    Dim updatedItem = dbContext.GetCostCentre(CostCentre.CostCentreID)
                    If Not IsNothing(updatedItem) Then
                        'other item fields are used as foreign keys and thus not editable
                        updatedItem.Description = CostCentre.Description
                        updatedItem.Active = CostCentre.Active
                        ' The row from GetCostCentre is saved by this call with only its
                        ' Description and Active fields changed.
                        dbContext.SaveChanges()


                        Return New PTSAPIResponse() With {
                            .Prescription = Nothing,
                            .ResponseScannerText = "",
                            .ResponseText = "Updated Cost Centre with ID " & CostCentre.CostCentreID,
                            .WasError = False
                        }
                    Else
                        ' On insert, every field of the posted cost centre is stored, including
                        ' the ones the update branch leaves untouched.
                        dbContext.CostCentres.Add(CostCentre)
                        dbContext.SaveChanges()

                        Return New PTSAPIResponse() With {
                            .Prescription = Nothing,
                            .ResponseScannerText = "",
                            .ResponseText = "Created Cost Centre with ID " & CostCentre.CostCentreID,
                            .WasError = False
                        }
                    End If

                End Using
            Catch ex As Exception
                Try
                    ' log error using Elmah
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch e As Exception
                    ' ignore errors from Elmah logging
                End Try
                ' Any failure in lookup, update or insert is logged and its message returned with
                ' WasError set.
                Return New PTSAPIResponse() With {
                            .Prescription = Nothing,
                            .ResponseScannerText = "",
                            .ResponseText = ex.Message,
                            .WasError = True
                        }
            End Try

        End Function


        ''' <summary>
        ''' Add or update drug details
        ''' </summary>
        ''' <param name="Drug">Drug</param>
        <Route("api/prescriptions/AddOrUpdateDrugDetails")>
        <HttpPost>
        Public Function AddOrUpdateDrugDetails(Drug As Drug) As PTSAPIResponse
            Try
                Using dbContext = New ApplicationDbContext
                    ' Same update-or-insert pattern as cost centres, keyed on the posted DrugID.
                    Dim updatedItem = dbContext.GetDrug(Drug.DrugID)
                    If Not IsNothing(updatedItem) Then
                        'other item fields are used as foreign keys and thus not editable
                        updatedItem.Description = Drug.Description
                        updatedItem.Discontinued = Drug.Discontinued
                        ' Only Description and Discontinued are copied onto the stored drug before
                        ' saving.
                        dbContext.SaveChanges()


                        Return New PTSAPIResponse() With {
                            .Prescription = Nothing,
                            .ResponseScannerText = "",
                            .ResponseText = "Updated Drug with ID " & Drug.DrugID,
                            .WasError = False
                        }
                    Else
                        ' A drug not found by DrugID is added as posted, with all of its fields
                        ' stored.
                        dbContext.Drugs.Add(Drug)
                        dbContext.SaveChanges()

                        Return New PTSAPIResponse() With {
                            .Prescription = Nothing,
                            .ResponseScannerText = "",
                            .ResponseText = "Created Drug with ID " & Drug.DrugID,
                            .WasError = False
                        }
                    End If

                End Using
            Catch ex As Exception
                Try
                    ' log error using Elmah
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch e As Exception
                    ' ignore errors from Elmah logging
                End Try
                ' Lookup, update and insert failures are logged and returned as the exception
                ' message with WasError set.
                Return New PTSAPIResponse() With {
                            .Prescription = Nothing,
                            .ResponseScannerText = "",
                            .ResponseText = ex.Message,
                            .WasError = True
                        }
            End Try

        End Function


    End Class


End Namespace
