Imports System.Data
Imports System.Data.Entity
Imports PTSModels
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Http
Imports System
Imports System.Web
Imports System.Web.Http.Description

Namespace Controllers.API
    Partial Public Class PrescriptionsController
        Inherits System.Web.Http.ApiController

        <System.Web.Http.Route("api/prescriptions/GetPrescriptionsForNationalOrLocalId")>
        <System.Web.Http.Cors.EnableCors("*", "*", "*")>
        Public Function GetPrescriptionsForNationalOrLocalId(ByVal id As String, ByVal username As String, ByVal password As String, Optional ByVal admissionDate As Date? = Nothing) As System.Web.Http.IHttpActionResult
            Using db As New ApplicationDbContext
                Dim PrescriptionIDs As New List(Of Integer)
                Dim PrescriptionList As New List(Of SimplePrescriptionAPI)
                Dim cif As SimplePrescriptionAPI = Nothing

                'confirm this user is a valid client through username and password.  Might be better off to do with an app key
                'with HTTPS, password will be sent encrypted.  so, unencrypting that and checking against the hash
                If checkUser(username, password) = False Then

                    Return Unauthorized()

                Else
                    Dim presDate As Date

                    If IsNothing(admissionDate) Then
                        presDate = DateAdd(DateInterval.Day, -CInt(db.GetAppSetting("PATIDDAYS")), Date.Now())
                    Else
                        presDate = admissionDate.Value
                    End If

                    Dim result = (From p In db.Prescriptions
                        From a In p.Patients
                        Where ((a.NationalID = id) Or (a.LocalID = id)) And (p.Requested >= presDate)
                        Select p).OrderBy(Function(b) b.Status).ThenByDescending(Function(a) a.PrescriptionID).Select(Function(c) c.PrescriptionID)

                    PrescriptionIDs = result.ToList
                    'If we have prescriptions for this person
                    If IsNothing(PrescriptionIDs) = False Then
                        'if we have found them in the DB
                        If PrescriptionIDs.Count > 0 Then
                            For Each pr In PrescriptionIDs


                                Try
                                    cif = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(pr, "", False), "", True, "", True, False)
                                    'if there's nothing here, we will just skip it

                                    If IsNothing(cif) = False Then
                                        PrescriptionList.Add(cif)
                                    End If
                                    cif = Nothing

                                Catch ex As Exception
                                    'if this erroring out, then we'll just drop it off the list,
                                    'but keep going 
                                    Try
                                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                                    Catch inner As Exception
                                    End Try
                                End Try
                            Next
                        End If
                    End If
                    'if we have at least one CIF then we can use it 
                    If IsNothing(PrescriptionList) = False Then
                        If PrescriptionList.Count > 0 Then
                            Return Ok(PrescriptionList)
                        Else
                            'If not and we have an error
                            Return NotFound()
                        End If
                    Else
                        Return NotFound()
                    End If
                End If
            End Using
        End Function

        <ApiExplorerSettings(IgnoreApi:=True)>
        <System.Web.Http.NonAction()>
        Public Function GetPrescription(ByVal id As Integer) As PTSAPIResponse
            Return GetPrescription(id, "ADMIN", ConfigurationManager.AppSettings("StaffApiPassword"))
        End Function

        <System.Web.Http.Route("api/prescriptions/GetPrescription")>
        Public Function GetPrescription(ByVal id As Integer, ByVal username As String, ByVal password As String) As PTSAPIResponse
            Dim db As New ApplicationDbContext
            Try
                Dim aPTS As SimplePrescriptionAPI
                'confirm this user is a valid client through username and password.  Might be better off to do with an app key
                'with HTTPS, password will be sent encrypted.  so, unencrypting that and checking against the hash
                If checkUser(username, password) = False Then

                    Dim errPTS As New PTSAPIResponse
                    errPTS.Prescription = Nothing
                    errPTS.ResponseScannerText = My.Resources.DisplayResources.UnknownUserScanner
                    errPTS.ResponseText = My.Resources.DisplayResources.UnknownUser
                    errPTS.WasError = True
                    Return errPTS

                Else

                    'If the password here matches the super secret password,
                    'then they are a staff member so we can show them all the nasty details
                    'that the usual 3rd party app is not supposed to see
                    If password = ConfigurationManager.AppSettings("StaffApiPassword") Then

                        aPTS = db.GetSimplePrescriptionDetails(db.GetMinimalPrescriptionDetails(id), "", True, "", True, False)
                    Else
                        'just get the normal details we want for a patient app user
                        aPTS = db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(id, "", False), "", True, "", True, False)
                    End If

                    If IsNothing(aPTS) = False Then
                        Dim retPTS As New PTSAPIResponse
                        retPTS.Prescription = aPTS
                        retPTS.ResponseScannerText = My.Resources.DisplayResources.Prescription & " " & aPTS.PrescriptionId.ToString() & " " & My.Resources.DisplayResources.SuccessfulScanScanner
                        retPTS.ResponseText = My.Resources.DisplayResources.Prescription & " " & aPTS.PrescriptionId & " " & My.Resources.DisplayResources.SuccessfullScan
                        retPTS.WasError = False
                        Return retPTS
                    Else
                        Dim retPTS As New PTSAPIResponse
                        retPTS.Prescription = Nothing
                        retPTS.ResponseScannerText = My.Resources.DisplayResources.UnknownPrescriptionScanner
                        retPTS.ResponseText = My.Resources.DisplayResources.UnknownPrescription
                        retPTS.WasError = True
                        Return retPTS
                    End If
                End If

            Catch ex As Exception

                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Catch inner As Exception
                End Try
                Dim errPTS As New PTSAPIResponse
                errPTS.Prescription = Nothing
                errPTS.ResponseScannerText = My.Resources.DisplayResources.SystemErrorScanner
                errPTS.ResponseText = My.Resources.DisplayResources.SystemError & ":" & ex.Message
                errPTS.WasError = True
                Return errPTS

            Finally
                If IsNothing(db) = False Then
                    db.Dispose()
                End If
            End Try


        End Function


        <System.Web.Http.Route("api/prescriptions/PostPrescriptionWithCreationOptions")>
        <System.Web.Http.HttpPost()>
        <System.Web.Http.Cors.EnableCors("*", "*", "*")>
        Public Function PostPrescriptionWithCreationOptions(ByVal prescription As PrescriptionWithCreationOptions) As PTSAPIResponse
            Return PostPrescription(prescription.prescription, prescription.start, prescription.notes, False)

        End Function

    End Class
End Namespace
