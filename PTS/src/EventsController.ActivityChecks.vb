' These private checks decide whether a scanned user may move a prescription to another ward,
' record an activity, or be named responsible pharmacist. Each one returns a PTSAPIResponse
' instead of throwing. On failure the response has WasError True, screen text and shorter scanner
' text. On success WasError is False and the scanner text is empty. Permissions come from the
' user's claims: most are compared with the string "True", and SETRESPONSIBLE is read as a number.
' No response built here carries a prescription.
Imports System.Net.Http
Imports System.Web.Http
Imports PTSModels
Imports System.Web
Imports System.Data.Entity
Imports System.Net.Mail
Imports Rotativa
Imports Newtonsoft.Json
Imports System.Web.Mvc
Imports System.Web.Http.Description
Imports System.Net.Http.Formatting

Partial Public Class EventsController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' The permission is judged against the prescription's current ward, not the target ward. The
    ''' target ward is used only for the {1} slot of the message. usr is never null-checked here,
    ''' and prescription.CurrentWard must be loaded because its Description is always read.
    ''' </summary>
    Private Function CanUserChangeWard(ByVal usr As PTSUser, ByVal ward As Ward, ByVal prescription As Prescription) As PTSAPIResponse
        Dim ret As PTSAPIResponse = Nothing
        Dim uw As UserWard = Nothing

        ' A lockout blocks the user only while its end time is still in the future.
        If usr.LockoutEnabled And usr.LockoutEndDateUtc > DateTime.UtcNow Then
            ret = New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.InvalidUserScanner, .ResponseText = My.Resources.DisplayResources.InvalidUser, .WasError = True}
            Return ret
        End If

        ' Dispensary staff pass if any dispensary they are linked to includes the prescription's
        ' current ward. Other users need a direct UserWard entry for that ward.
        If usr.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(c) c.ClaimValue).FirstOrDefault = "True" Then
            'Get the user wards they can see.
            'For this, at the top level of their security they can see the whole of the dispensary, so we just need to find a ward in that dispensary.
            Dim wds = (From d As UserDispensary In usr.UserDispensaries
                       From w As WardDispensary In d.Dispensary.Wards
                       Select d, w).Where(Function(x) x.w.WardID = prescription.CurrentWardId)
            ' This UserWard is built only as a found marker for the check below. It is never added
            ' to a context here.
            If wds.Select(Function(x) x.w).Count > 0 Then
                uw = New UserWard With {.PTSUserId = usr.Id, .IsDefault = False, .WardID = prescription.CurrentWardId}
            End If
        Else
            'Get the ward by the current ID of the prescription
            uw = (From w As UserWard In usr.UserWards
                  Where w.WardID() = prescription.CurrentWard.WardID).FirstOrDefault
        End If

        'Check if we have found the ward
        Using dbConnection As New ApplicationDbContext
            ' Both outcomes take their wording from system notes held in the database. {0} is
            ' filled with the current ward and {1} with the new ward, so the OK note differs from
            ' the error note only in the WasError flag.
            If IsNothing(uw) Then
                ret = New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = dbConnection.GetSystemNote(ApplicationDbContext.SystemNotes.SYSCHANGEDWARDERROR).AbbreviatedText.Replace("{0}", prescription.CurrentWard.Description).Replace("{1}", ward.Description), .WasError = True}
            Else
                ret = New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = dbConnection.GetSystemNote(ApplicationDbContext.SystemNotes.SYSCHANGEDWARDOK).AbbreviatedText.Replace("{0}", prescription.CurrentWard.Description).Replace("{1}", ward.Description), .WasError = False}
            End If
        End Using

        Return ret
    End Function

    ''' <summary>
    ''' The checks run in order: missing user, locked-out user, the claim-based activity filter,
    ''' missing activity, then job role. The first check that fails decides the response.
    ''' </summary>
    Private Function CanUserRecordActivity(ByVal activity As Activity, ByVal usr As PTSUser) As PTSAPIResponse
        Dim ret As PTSAPIResponse = Nothing

        If IsNothing(usr) Then
            ret = New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.UnknownUserScanner, .ResponseText = My.Resources.DisplayResources.UnknownUser, .WasError = True}
        ElseIf usr.LockoutEnabled And usr.LockoutEndDateUtc > DateTime.UtcNow Then
            ret = New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.InvalidUserScanner, .ResponseText = My.Resources.DisplayResources.InvalidUser, .WasError = True}
        Else
            'Check if they have the override activity to be able to see all options
            If Not IsNothing(activity) AndAlso usr.Claims.Where(Function(c) c.ClaimType = "RECORDACTIVITY").Select(Function(c) c.ClaimValue).FirstOrDefault <> "True" Then
                ' Without the RECORDACTIVITY claim, a user may record only the activity with ID 1,
                ' and only if their BOOKIN claim is "True". Any other activity is refused at once.
                ' A Nothing activity skips this filter and reaches the invalid-activity response
                ' below.
                If activity.ActivityID = 1 Then
                    If usr.Claims.Where(Function(c) c.ClaimType = "BOOKIN").Select(Function(c) c.ClaimValue).FirstOrDefault <> "True" Then
                        ' The permission text takes the user's name for {0} and the activity
                        ' description for {1}.
                        Return New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.ActivityNoPermissionScanner.Replace("{0}", usr.Name).Replace("{1}", activity.Description), .ResponseText = My.Resources.DisplayResources.ActivityNoPermission.Replace("{0}", usr.Name).Replace("{1}", activity.Description), .WasError = True}
                    End If
                Else
                    Return New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.ActivityNoPermissionScanner.Replace("{0}", usr.Name).Replace("{1}", activity.Description), .ResponseText = My.Resources.DisplayResources.ActivityNoPermission.Replace("{0}", usr.Name).Replace("{1}", activity.Description), .WasError = True}
                End If
            End If

            ' This is reached for a Nothing activity whether or not the user holds RECORDACTIVITY.
            If IsNothing(activity) Then
                ret = New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.InvalidActivityScanner, .ResponseText = My.Resources.DisplayResources.InvalidActivity, .WasError = True}
            Else
                'Check the job role lvl for the user
                If activity.JobRoles.Count > 0 Then
                    'Check if for the activity, if the job role of the user is contained.
                    If IsNothing(usr.JobRole) Then
                        ' If an activity lists job roles, a user with no job role can never record
                        ' it, even with the RECORDACTIVITY claim.
                        ret = New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.ActivityNoPermissionScanner.Replace("{0}", usr.Name).Replace("{1}", activity.Description), .ResponseText = My.Resources.DisplayResources.ActivityNoPermission.Replace("{0}", usr.Name).Replace("{1}", activity.Description), .WasError = True}
                        Return ret
                    End If
                    Dim jrID As Integer = usr.JobRole.JobRoleID
                    ' For example, if the activity allows roles 2 and 5 and the user holds role 3,
                    ' no match is found and the request is refused. An activity with no job roles
                    ' skips this test entirely.
                    If activity.JobRoles.Where(Function(j) j.JobRoleID = jrID).ToList.Count = 0 Then
                        ret = New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.ActivityNoPermissionScanner.Replace("{0}", usr.Name).Replace("{1}", activity.Description), .ResponseText = My.Resources.DisplayResources.ActivityNoPermission.Replace("{0}", usr.Name).Replace("{1}", activity.Description), .WasError = True}
                        Return ret
                    End If
                End If

                ' Success carries a fixed English text rather than a resource string.
                ret = New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = "User can Scan", .WasError = False}
            End If
        End If
        Return ret
    End Function
    ''' <summary>
    ''' usr is the proposed pharmacist and recordinguser is the person scanning. The proposed user
    ''' must exist, have a non-empty registration number and not be locked out before the recording
    ''' user is looked at.
    ''' </summary>
    Private Function CanUserBeResponsiblePharmacist(ByVal usr As PTSUser, ByVal recordinguser As PTSUser) As PTSAPIResponse
        Dim ret As PTSAPIResponse = Nothing

        If IsNothing(usr) Then
            ret = New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.UnknownUserScanner, .ResponseText = My.Resources.DisplayResources.UnknownUser, .WasError = True}
        Else
            ' A Nothing and an empty registration number both give the same CannotBeResponsible
            ' response.
            If IsNothing(usr.ProfRegNo) Then
                ret = New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.CannotBeResponsibleScanner, .ResponseText = My.Resources.DisplayResources.CannotBeResponsible, .WasError = True}
                Return ret
            Else
                If usr.ProfRegNo = "" Then
                    ret = New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.CannotBeResponsibleScanner, .ResponseText = My.Resources.DisplayResources.CannotBeResponsible, .WasError = True}
                    Return ret
                End If
            End If
            ' A locked-out pharmacist gets the CannotBeResponsible text, not the InvalidUser text
            ' that the other checks use.
            If usr.LockoutEnabled And usr.LockoutEndDateUtc > DateTime.UtcNow Then
                ret = New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.CannotBeResponsibleScanner, .ResponseText = My.Resources.DisplayResources.CannotBeResponsible, .WasError = True}
            ElseIf IsNothing(recordinguser) Then
                ret = New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.UnknownUserScanner, .ResponseText = My.Resources.DisplayResources.UnknownUser, .WasError = True}
            Else
                ' Users naming themselves need no claim. Naming someone else needs a
                ' SETRESPONSIBLE claim whose value converts to an integer of at least 2. A missing
                ' claim converts from Nothing to 0 and is refused. A value of "1" is refused and
                ' "2" passes.
                If recordinguser.Id <> usr.Id Then
                    'Check if they have the override activity to be able to set them as responsible
                    If CInt(recordinguser.Claims.Where(Function(c) c.ClaimType = "SETRESPONSIBLE").Select(Function(c) c.ClaimValue).FirstOrDefault) < 2 Then
                        ' This refusal reuses the unknown-user wording rather than a permission
                        ' message.
                        ret = New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = My.Resources.DisplayResources.UnknownUserScanner, .ResponseText = My.Resources.DisplayResources.UnknownUser, .WasError = True}
                        Return ret
                    End If
                End If
                ' Success again carries a fixed English text rather than a resource string.
                ret = New PTSAPIResponse() With {.Prescription = Nothing, .ResponseScannerText = "", .ResponseText = "User can be responsible pharmacist", .WasError = False}
            End If
        End If
        Return ret
    End Function

End Class
