' Three private checks decide whether a user may collect a prescription, deliver it, or move it to
' another dispensary. Each check returns a PTSAPIResponse whose WasError flag and texts carry the
' verdict instead of throwing, and every response leaves Prescription as Nothing. Each check first
' rejects a locked-out account, then tests the user's claims and ward or dispensary links against
' the prescription. Collect and deliver differ only in the claim they require and their success
' text. The dispensary-change check builds its message from stored system notes instead.
Imports System.Web.Http
Imports PTSModels
Imports PTS.My.Resources
Imports System.Data.Entity.Infrastructure
Imports System.Net.Http
Imports System.Web
Imports System.Web.Mvc
Imports System.Net.Http.Formatting
Imports System.Data.Entity
Imports Newtonsoft.Json
Imports System.Data.Entity.Core.Objects
Imports PTSPatientLookup
Imports System.Web.Http.Description
Imports System.Web.Http.Results
Imports System.ComponentModel.DataAnnotations
Imports Microsoft.AspNet.Identity.EntityFramework.IdentityUserClaim
Imports Microsoft.AspNet.SignalR
Imports PagedList


Partial Public Class EventsController
    Inherits System.Web.Http.ApiController

    Private Function CanUserCollect(ByVal usr As PTSUser, ByVal prescription As Prescription) As PTSAPIResponse
        Dim result As PTSAPIResponse = Nothing

        ' A lock applies only while both conditions hold: LockoutEnabled is set and the end date
        ' is still in the future, so a past end date lets the user through.
        If usr.LockoutEndDateUtc > DateTime.UtcNow AndAlso usr.LockoutEnabled Then
            result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.InvalidUserScanner, .ResponseText = DisplayResources.InvalidUser, .WasError = True}
            Return result
        End If

        ' Only the first COLLECT claim is read. If the claim is missing, FirstOrDefault gives
        ' Nothing, which VB compares as an empty string, so the user is rejected. Any value other
        ' than "True" is rejected the same way.
        If usr.Claims.Where(Function(c) c.ClaimType = "COLLECT").Select(Function(c) c.ClaimValue).FirstOrDefault() <> "True" Then
            result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.InvalidUserScanner, .ResponseText = DisplayResources.InvalidUser, .WasError = True}
            Return result
        End If

        ' Dispensary staff are judged by the prescription's dispensary, not its current ward;
        ' everyone else falls to the ward check below.
        If usr.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(c) c.ClaimValue).FirstOrDefault() = "True" Then
            ' The check passes only if a dispensary link matching prescription.DispensaryId has at
            ' least one ward. For example, a user linked to dispensary 3 whose Wards list is empty
            ' gets a count of 0 and the not-allocated error, even though the link exists.
            If usr.UserDispensaries.SelectMany(Function(d) d.Dispensary.Wards, Function(d, w) New With {.d = d, .w = w}).Where(Function(a) a.d.DispensaryId = prescription.DispensaryId).Select(Function(a) a.w).Count() = 0 Then
                result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.InvalidUserScanner, .ResponseText = DisplayResources.UserNotAllocatedToWard, .WasError = True}
            Else
                result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = "User can Collect", .WasError = False}
            End If
        Else
            ' Non-dispensary users pass only when one of their UserWards has a WardId equal to the
            ' prescription's CurrentWardId, where the prescription is now.
            If usr.UserWards.Where(Function(u) u.WardId = prescription.CurrentWardId).Select(Function(w) w.Ward).Count() = 0 Then
                result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.InvalidUserScanner, .ResponseText = DisplayResources.UserNotAllocatedToWard, .WasError = True}
            Else
                result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = "User can Collect", .WasError = False}
            End If
        End If

        Return result
    End Function
    ''' <summary>
    ''' Mirrors CanUserCollect step for step but requires the DELIVER claim, so changes to one
    ''' usually belong in both.
    ''' </summary>
    Private Function CanUserDeliver(ByVal usr As PTSUser, ByVal prescription As Prescription) As PTSAPIResponse
        Dim result As PTSAPIResponse = Nothing
        If usr.LockoutEndDateUtc > DateTime.UtcNow AndAlso usr.LockoutEnabled Then
            result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.InvalidUserScanner, .ResponseText = DisplayResources.InvalidUser, .WasError = True}
            Return result
        End If

        If usr.Claims.Where(Function(c) c.ClaimType = "DELIVER").Select(Function(c) c.ClaimValue).FirstOrDefault() <> "True" Then
            result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.InvalidUserScanner, .ResponseText = DisplayResources.InvalidUser, .WasError = True}
            Return result
        End If

        If usr.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(c) c.ClaimValue).FirstOrDefault() = "True" Then
            If usr.UserDispensaries.SelectMany(Function(d) d.Dispensary.Wards, Function(d, w) New With {.d = d, .w = w}).Where(Function(a) a.d.DispensaryId = prescription.DispensaryId).Select(Function(a) a.w).Count() = 0 Then
                result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.InvalidUserScanner, .ResponseText = DisplayResources.UserNotAllocatedToWard, .WasError = True}
            Else
                result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = "User can Deliver", .WasError = False}
            End If
        Else
            If usr.UserWards.Where(Function(u) u.WardId = prescription.CurrentWardId).Select(Function(w) w.Ward).Count() = 0 Then
                result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.InvalidUserScanner, .ResponseText = DisplayResources.UserNotAllocatedToWard, .WasError = True}
            Else
                result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = "User can Deliver", .WasError = False}
            End If
        End If

        Return result
    End Function
    ''' <summary>
    ''' The dispensary parameter is the target. The user's links are compared with the
    ''' prescription's current dispensary, not the target, and no COLLECT, DELIVER or staff claim is
    ''' checked.
    ''' </summary>
    Private Function CanUserChangeDispensary(ByVal usr As PTSUser, ByVal dispensary As Dispensary, ByVal prescription As Prescription) As PTSAPIResponse
        Dim result As PTSAPIResponse = Nothing
        If usr.LockoutEndDateUtc > DateTime.UtcNow AndAlso usr.LockoutEnabled Then
            result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = DisplayResources.InvalidUserScanner, .ResponseText = DisplayResources.InvalidUser, .WasError = True}
            Return result
        End If


        Dim UserDispensary As UserDispensary

        UserDispensary = usr.UserDispensaries.Where(Function(a) a.DispensaryId = prescription.DispensaryId).FirstOrDefault()

        ' The context is opened here only to read the system note templates used for the message.
        Using context As New ApplicationDbContext
            If IsNothing(UserDispensary) Then

                ' {0} becomes the current dispensary's description and {1} the target's. With
                ' current "Main" and target "East", a template "{0} to {1}" reads "Main to East".
                ' This error shares its text with the one below, so a caller cannot tell which
                ' case failed.
                result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = context.GetSystemNote(ApplicationDbContext.SystemNotes.SYSCHANGEDISPENSARYERROR).AbbreviatedText.Replace("{0}", prescription.Dispensary.Description).Replace("{1}", dispensary.Description), .WasError = True}
            Else


                ' The target must list the prescription's type among its PrescriptionTypes; if it
                ' doesn't, the move is refused.
                If IsNothing(dispensary.PrescriptionTypes.Where(Function(a) a.PrescriptionTypeId = prescription.PrescriptionTypeId).FirstOrDefault()) Then
                    result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = context.GetSystemNote(ApplicationDbContext.SystemNotes.SYSCHANGEDISPENSARYERROR).AbbreviatedText.Replace("{0}", prescription.Dispensary.Description).Replace("{1}", dispensary.Description), .WasError = True}
                Else
                    result = New PTSAPIResponse With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = context.GetSystemNote(ApplicationDbContext.SystemNotes.SYSCHANGEDISPENSARYOK).AbbreviatedText.Replace("{0}", prescription.Dispensary.Description).Replace("{1}", dispensary.Description), .WasError = False}
                End If
            End If
        End Using

        ' Exactly one branch above sets result, so this never returns Nothing.
        Return result
    End Function

End Class
