' Renders the picker of homepage tabs a user has not yet added, and redirects a staff member's
' professional registration number to a public register lookup. Each action opens and disposes its
' own ApplicationDbContext, and neither shares state with the other.
Imports System.Data.Entity
Imports System.Data.Entity.Validation
Imports System.Linq
Imports System.Net
Imports System.Web
Imports System.Web.Mvc
Imports PTS.Constants
Imports PTS.Models
Imports PTSModels
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.AspNet.Identity.EntityFramework
Imports PagedList
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.Cookies
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json.Linq
Imports System.Web.UI
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices
Imports System.Security.Claims
Imports System.Security.Principal
Imports Microsoft.AspNet.Identity
Imports Rotativa
Imports PTS.Security
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Namespace Controllers
Partial Public Class UsersController

    Inherits System.Web.Mvc.Controller

    Function GetHomepageTabPicker(userId As String) As PartialViewResult

        ' Any exception is swallowed, so the function falls through and returns Nothing instead of
        ' a view.
        Try
            Using db As New ApplicationDbContext()
                Dim remainingTabs = db.GetRemainingHomepageTabsForUser(userId)
                Return PartialView("HomepageTabPicker", remainingTabs)
            End Using

        Catch ex As Exception
        End Try

    End Function

    <HttpGet>
    Public Function CheckProfRegNo(PTSUserId As String, CurrentProfRegNo As String) As ActionResult
        Try
            ' This sets the protocol for the whole process, not only this request, before the
            ' outbound redirect target is built.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim FoundUser As PTSUser = Nothing
            Dim url As String = ""
            Using db As New ApplicationDbContext
                FoundUser = db.GetUserDetails(PTSUserId, False)
            End Using
            If Not IsNothing(FoundUser) Then
                ' Only the first DISPENSARYSTAFF claim counts, and its value must be exactly
                ' "True" to pick the pharmacist register.
                Dim IsGPhCJobRole = (From c As IdentityUserClaim In FoundUser.Claims Where c.ClaimType = "DISPENSARYSTAFF" Select c.ClaimValue).FirstOrDefault

                If IsGPhCJobRole = "True" Then
                    ' The prefix is stripped, so "GPhC 2012345" or "GPhC2012345" both become
                    ' "2012345". A Nothing number throws here and ends in 404.
                    url = "https://www.pharmacyregulation.org/registers/pharmacist/registrationnumber/" & CurrentProfRegNo.Replace("GPhC ", "").Replace("GPhC", "")
                Else
                    ' Every other user, including one with no claim, is sent to the nursing
                    ' register PIN search.
                    url = "https://www.nmc.org.uk/registration/search-the-register?PinNumber=" & CurrentProfRegNo
                End If

                Return Redirect(url)
            End If
            Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
        Catch ex As Exception
            ' Failures are reported the same way as an unknown user.
            Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
        End Try
    End Function


End Class
End Namespace
