Imports PTSModels
Imports System.Data.Entity
Imports System.Web.Http
Imports System.Web.Http.Cors
Imports System.Net.Http
Imports System.Web.Http.Description
Namespace Controllers.API
    Partial Public Class PrescriptionsController
        Inherits ApiController

        ''' <summary>
        ''' Returns the prescription type whose PrescriptionTypeID equals id, or Nothing when no row
        ''' matches or the query throws, so a Nothing result does not by itself tell the caller
        ''' which of the two happened.
        ''' </summary>
        <Route("api/prescriptions/GetPrescriptionTypeDetails")>
        Public Function GetPrescriptionTypeDetails(ByVal id As Integer) As PrescriptionType
            Using db As New ApplicationDbContext
                ' Turning off proxy creation makes EF return plain entity objects; a dynamic proxy
                ' could try lazy loading while being serialized after the Using block has disposed
                ' the context. Every lookup in this file sets it for the same reason.
                db.Configuration.ProxyCreationEnabled = False
                Try
                    ' AsNoTracking skips change tracking because the entity is only read and
                    ' handed back; FirstOrDefault gives Nothing for an unknown id instead of
                    ' throwing.
                    Return db.PrescriptionTypes.AsNoTracking().Where(Function(p) p.PrescriptionTypeID = id).FirstOrDefault
                Catch ex As Exception
                    ' Logging has its own Try so a failure inside Elmah, for example when there is
                    ' no current HTTP context, cannot replace the Nothing result with a second
                    ' exception.
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch ex2 As Exception

                    End Try
                    Return Nothing
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Finds the prescription type through its EPrescribeOrderTypeMappings; the first type that
        ''' has a mapping matching both orderType and subType is returned, so several matching
        ''' mappings resolve to whichever row the database yields first.
        ''' </summary>
        <Route("api/prescriptions/GetPrescriptionTypeDetailsFromOrderType")>
        Public Function GetPrescriptionTypeDetailsFromOrderType(ByVal orderType As String, subType As String) As PrescriptionType
            Using db As New ApplicationDbContext
                db.Configuration.ProxyCreationEnabled = False
                Try
                    ' A subType of Nothing is searched as the empty string, so it selects only
                    ' mappings stored with SubType "". For example, order type "A" with no subtype
                    ' never matches a mapping stored as ("A", "B").
                    If IsNothing(subType) Then
                        Return (From p In db.PrescriptionTypes
                                From o In p.EPrescribeOrderTypeMappings
                                Where o.OrderType = orderType And o.SubType = ""
                                Select p).AsNoTracking().FirstOrDefault
                    Else
                        Return (From p In db.PrescriptionTypes
                                From o In p.EPrescribeOrderTypeMappings
                                Where o.OrderType = orderType And o.SubType = subType
                                Select p).AsNoTracking().FirstOrDefault
                    End If
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch errorEx As Exception

                    End Try
                    Return Nothing
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Delegates to the context's GetDispensaryForAPI with the numeric dispensary key; a thrown
        ''' exception is logged and turned into a Nothing result.
        ''' </summary>
        <Route("api/prescriptions/GetDispensaryDetails")>
        Public Function GetDispensaryDetails(ByVal id As Integer) As Dispensary
            Using db As New ApplicationDbContext
                db.Configuration.ProxyCreationEnabled = False
                Try
                    Return db.GetDispensaryForAPI(id)
                Catch ex As Exception
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Return Nothing
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Looks the dispensary up by its e-prescribing identifier string instead of the numeric
        ''' key that GetDispensaryDetails takes.
        ''' </summary>
        <Route("api/prescriptions/GetDispensaryDetailsFromEPrescribingID")>
        Public Function GetDispensaryDetailsFromEPrescribingID(ByVal id As String) As Dispensary
            Using db As New ApplicationDbContext
                db.Configuration.ProxyCreationEnabled = False
                Try
                    Return db.GetDispensaryFromEPrescribingId(id)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch ex2 As Exception

                    End Try

                    Return Nothing
                End Try
            End Using
        End Function
        ''' <summary>
        ''' The EnableCors wildcards allow calls from any origin, with any header and any method;
        ''' the ward is resolved from its e-prescribing identifier.
        ''' </summary>
        <Route("api/prescriptions/GetWardDetailsFromEPrescribingID")>
        <EnableCors("*", "*", "*")>
        Public Function GetWardDetailsFromEPrescribingID(ByVal id As String) As Ward
            Using db As New ApplicationDbContext
                db.Configuration.ProxyCreationEnabled = False
                Try
                    Return db.GetWardFromEprescribingIdforAPI(id)
                Catch ex As Exception
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Return Nothing
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Cost centre ids are strings here. AddOrUpdateCostCentreDetails uses the same
        ''' GetCostCentre lookup to choose between update and insert.
        ''' </summary>
        <Route("api/prescriptions/GetCostCentreDetails")>
        Public Function GetCostCentreDetails(ByVal id As String) As CostCentre
            Using db As New ApplicationDbContext
                db.Configuration.ProxyCreationEnabled = False
                Try
                    Return db.GetCostCentre(id)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch ex2 As Exception

                    End Try
                    Return Nothing
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Drug ids are strings. AddOrUpdateDrugDetails uses the same GetDrug lookup to choose
        ''' between update and insert.
        ''' </summary>
        <Route("api/prescriptions/GetDrugDetails")>
        Public Function GetDrugDetails(ByVal id As String) As Drug
            Using db As New ApplicationDbContext
                db.Configuration.ProxyCreationEnabled = False
                Try
                    Return db.GetDrug(id)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch ex2 As Exception

                    End Try
                    Return Nothing
                End Try
            End Using
        End Function
        ''' <summary>
        ''' Gets a collection of prescriptions
        ''' </summary>
        ''' <param name="bagId">The bag number for which to retrieve prescriptions</param>
        ''' <returns>Collection of prescriptions</returns>
        <ApiExplorerSettings(IgnoreApi:=True)>
        <System.Web.Http.NonAction()>
        Public Function GetPrescriptionsInBag(ByVal bagId As Integer) As IHttpActionResult
            ' NonAction keeps this overload off the routing table. It runs the credentialed
            ' overload as the ADMIN user with the password from the ApiAdminPassword app setting,
            ' so server-side callers do not pass credentials.
            Return GetPrescriptionsInBag(bagId, "ADMIN", ConfigurationManager.AppSettings("ApiAdminPassword"))
        End Function

        ''' <summary>
        ''' Gets a collection of prescriptions
        ''' </summary>
        ''' <param name="bagId">The bag number for which to retrieve prescriptions</param>
        ''' <returns>Collection of prescriptions</returns>
        <ApiExplorerSettings(IgnoreApi:=True)>
        Public Function GetPrescriptionsInBag(ByVal bagId As Integer, username As String, password As String) As IHttpActionResult
            Using db As New ApplicationDbContext
                Try
                    ' Credentials are checked before any query, so a failed check returns 401
                    ' without reading bag data.
                    If Not PTSShared.checkUser(username, password) Then
                        Return Unauthorized()
                    End If
                    Dim simpleprescs As New List(Of SimplePrescriptionAPI)
                    Dim prescs As List(Of Prescription) = db.GetPrescriptionsInBag(bagId, True)
                    ' A Nothing list and a list that yields no entries both end as 404, so callers
                    ' see the same result for an unknown bag and an empty one.
                    If Not IsNothing(prescs) Then
                        For Each presc In prescs
                            ' Each prescription in the bag is loaded again in full by its ID and
                            ' then reduced to the SimplePrescriptionAPI shape. A bag of n
                            ' prescriptions therefore costs one bag query plus n detail lookups
                            ' and n conversions.
                            simpleprescs.Add(db.GetSimplePrescriptionDetails(db.GetPrescriptionDetails(presc.PrescriptionID, "", False), "", True, "", False, False))
                        Next
                        If simpleprescs.Count > 0 Then
                            Return Ok(simpleprescs)
                        Else
                            Return NotFound()
                        End If
                    Else
                        Return NotFound()
                    End If
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch eEx As Exception

                    End Try
                    ' Any failure, including one during a detail lookup or conversion, is logged
                    ' and reported as a bodiless 400, and partial results are dropped.
                    Return BadRequest()
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Retrieves the prescriptions for a patient - identified by the national id or the local patient id.
        ''' </summary>
        ''' <param name="id">The patient id (nhs or local)</param>
        ''' <param name="admissionDate">The inpatient episode (containing the location when inpatient prescriptions are required</param>
        ''' <returns>Collection of associated prescriptions</returns>
        <ApiExplorerSettings(IgnoreApi:=True), EnableCors("*", "*", "*")>
        <System.Web.Http.NonAction()>
        Public Function GetPrecriptionsForNationalOrLocalId(ByVal id As String, Optional ByVal admissionDate As Date? = Nothing) As IEnumerable(Of SimplePrescriptionAPI)
            ' The name differs by one letter from the overload below; it forwards id and
            ' admissionDate unchanged to it.
            Return GetPrescriptionsForNationalOrLocalId(id, admissionDate)
        End Function

        ''' <summary>
        ''' Retrieves the prescriptions for a patient - identified by the national id or the local patient id.
        ''' </summary>
        ''' <param name="id">The patient id (nhs or local)</param>
        ''' <param name="admissionDate">The inpatient episode (containing the location when inpatient prescriptions are required</param>
        ''' <returns>Collection of associated prescriptions</returns>
        <ApiExplorerSettings(IgnoreApi:=True), EnableCors("*", "*", "*")>
        <System.Web.Http.NonAction()>
        Public Function GetPrescriptionsForNationalOrLocalId(ByVal id As String, Optional ByVal admissionDate As Date? = Nothing) As IEnumerable(Of SimplePrescriptionAPI)
            ' Calls the credentialed overload as ADMIN and unwraps the list only when the result
            ' is a 200 carrying List(Of SimplePrescriptionAPI). Any other result, such as 401 or
            ' 404, makes TryCast give Nothing, and the ?. operator then returns Nothing instead of
            ' throwing.
            Return TryCast(GetPrescriptionsForNationalOrLocalId(id, "ADMIN", ConfigurationManager.AppSettings("ApiAdminPassword"), admissionDate), Results.OkNegotiatedContentResult(Of List(Of SimplePrescriptionAPI)))?.Content
        End Function
    End Class
End Namespace
