' Answers the booking-in screen's lookup requests: a patient search by identifier, a drug search
' filtered by prescription type, and whether a prescription type shows dose units, alongside a
' password check and a default-ward table. Each public action opens its own ApplicationDbContext
' and resolves the prescription type first, and that type's settings then shape the rest of the
' query. When an input or record is missing, the actions return Nothing or False rather than
' throwing, so callers must handle an empty response.
Option Strict On

Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Web.Mvc
Imports System.Web.Mvc.Html
Imports Microsoft.AspNet.Identity
Imports System.Web
Imports Microsoft.AspNet.Identity.Owin
Imports PagedList
Imports System.Configuration
Imports System.Security.Claims
Imports System.Web.UI
Imports PTS.Utility
Imports PTS.SupplyManagement
Imports PTS.ApplicationUserManager
Imports PTSModels
Imports ReportsByServerAndDatabase = PTS.ReportRepository.ReportsByServerAndDatabase

Namespace Controllers
Partial Public Class BookingInController
    Inherits System.Web.Mvc.Controller

#Region "LAB changes"

    Public Function patientIdLookup(patientId As String, patientIdType As PTSPatientLookup.PatientLookup.PatientIdTypes, dispensaryId As Integer,
        prescriptionTypeId As Integer) As JsonResult
        Using db As New ApplicationDbContext()
            Dim prescriptionType As PrescriptionType = db.GetPrescriptionType(prescriptionTypeId)

            ' Without a known prescription type the patient lookup is never attempted, and the
            ' client gets an empty result.
            If IsNothing(prescriptionType) Then
                Return Nothing
            End If

            Dim pmill As BookingInViewModel = PTSPatientLookup.PatientLookup.GetPatientDetails(patientId, patientIdType,
                prescriptionType, ConfigurationManager.ConnectionStrings("DefaultConnection").ConnectionString)

            If Not IsNothing(pmill) Then
                ' Only the first returned patient gets the potential-duplicate flag, so
                ' GetPatientDetails is expected to return at least one patient whenever it returns
                ' a model. The id type is passed as its integer value.
                pmill.Patients(0).Duplicate = db.GetPotentialDuplicate(patientId, CInt(patientIdType), dispensaryId, prescriptionTypeId)
                Return Json(pmill, JsonRequestBehavior.AllowGet)
            Else
                Return Nothing
            End If
        End Using
    End Function

#End Region

#Region "drug Search"

    <HttpPost()>
    Public Function DrugSearch(ByVal q As String, ByVal dispensaryid As Integer, Optional prescriptiontypeid As Integer = 0, Optional wardid As Integer = 0) As JsonResult
        Using db As New ApplicationDbContext
            ' In Visual Basic a Nothing string compares equal to "", so a missing query also
            ' returns Nothing.
            If q <> "" Then
                Dim dList As PrescriptionType.DrugSourceLists
                ' These defaults apply only when no prescription type is given. A known type
                ' always replaces the schedules, but replaces the stock type only for ward drug
                ' lists.
                Dim cd As Drug.ControlledDrugCategory = CType(2047, Drug.ControlledDrugCategory)
                Dim wds = CType(2, PrescriptionType.WardDrugStocks)

                If prescriptiontypeid > 0 Then
                    Dim pt = db.GetPrescriptionType(prescriptiontypeid)
                    If IsNothing(pt) Then
                        Return Nothing
                    End If
                    dList = pt.DrugSourceList
                    cd = pt.ApplicableSchedules

                    If pt.DrugSourceList = PrescriptionType.DrugSourceLists.WardDrugList Then
                        wds = pt.DrugStockType
                    End If
                Else
                    dList = PrescriptionType.DrugSourceLists.DrugsTable
                End If

                ' Ward-based lists are searched by ward, so the dispensary filter is dropped by
                ' passing 0. For example, a WardStockList type with dispensaryid 12 searches with
                ' 0 and the supplied wardid.
                If (dList = PrescriptionType.DrugSourceLists.WardStockList Or dList = PrescriptionType.DrugSourceLists.WardStockListNoStockCheck Or
                    dList = PrescriptionType.DrugSourceLists.WardDrugList) And prescriptiontypeid > 0 Then
                    dispensaryid = 0
                End If

                Dim clientList = db.SearchDrugsForUser(User.Identity.GetUserId(), q, dList, False, dispensaryid, wardid, cd, wds)
                Return Json(clientList, JsonRequestBehavior.AllowGet)
            Else
                Return Nothing
            End If

        End Using
    End Function

#End Region

    Private Function checkPassword(user As PTSUser, password As String) As Boolean
        ' Any result other than Success, including one that asks for a rehash, counts as a failed
        ' check.
        If HttpContext.GetOwinContext().GetUserManager(Of ApplicationUserManager)().PasswordHasher.VerifyHashedPassword(user.PasswordHash, password) <> PasswordVerificationResult.Success Then
            Return False

        End If
        Return True
    End Function

    <HttpGet()>
    Public Function ShowDosesForPrescriptionType(prescriptiontypeid As Integer) As Boolean
        Using db As New ApplicationDbContext
            Dim pt = db.GetPrescriptionType(prescriptiontypeid)

            ' An unknown id yields False, so dose units are hidden.
            If Not IsNothing(pt) Then
                Return pt.ShowDoseUnits
            Else
                Return False
            End If
        End Using
    End Function

    Private Function GetDefaultWard(prescriptiontypeid As Integer) As Integer
        ' This is a fixed map from prescription type id to ward id. Id 14 and any unlisted id,
        ' such as 3 or 19, give 0.
        Select Case prescriptiontypeid
            Case 4
                Return 2
            Case 5
                Return 3
            Case 6
                Return 3
            Case 7
                Return 2
            Case 8
                Return 3
            Case 9
                Return 2
            Case 10
                Return 2
            Case 11
                Return 2
            Case 12
                Return 2
            Case 13
                Return 2
            Case 14
                Return 0
            Case 15
                Return 3
            Case 16
                Return 3
            Case 17
                Return 3
            Case 18
                Return 3
            Case Else
                Return 0
        End Select
    End Function


End Class
End Namespace
