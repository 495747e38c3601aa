' Builds the partial views used to maintain users: the template, dispensary and ward choosers, the
' registration review list and the password reset form. It also carries out the registration
' decisions sent back by the review list. GetUserRegistration turns each pending user into a
' RegistrationConfirmationViewModel holding confirm and deny options. When the user has a Windows
' logon and SECMODE is not "P", it also adds options that hand that logon to another user of the
' new user's default ward. RegisterUsers receives the chosen types, then emails, deletes, confirms
' or merges accounts. Every method opens its own ApplicationDbContext and disposes it before
' returning.
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.AspNet.Identity.EntityFramework
Imports PTSModels
Imports System.Security.Claims
Imports PagedList
Imports System.Net
Imports System.Data.Entity
Imports System.Web
Imports System.Web.Mvc
Imports System.Data.Entity.Infrastructure
Imports System.Resources
Imports Elmah
Imports System.DirectoryServices.AccountManagement
Namespace Controllers
Partial Public Class UsersController
    Inherits Controller

#Region "User Maint"
    ''' <summary>
    ''' Gives the view the template users as its model, plus ward and dispensary select lists
    ''' limited to what the signed-in user can see; isReset is passed through to the view unchanged.
    ''' </summary>
    Function GetUserTemplateChooser(Optional isReset As Boolean = False) As PartialViewResult
        Using db As New ApplicationDbContext
            Dim users As List(Of PTSUser) = db.GetTemplateUsers()
            Dim wards = db.GetWardListForUser(User.Identity.GetUserId, False)
            Dim dispensaries = db.GetDispensaryListForUser(User.Identity.GetUserId)

            ViewBag.wards = New SelectList(wards, "WardID", "Description")
            ViewBag.dispensaries = New SelectList(dispensaries, "DispensaryID", "Description")

            ViewBag.isReset = isReset

            Return PartialView("ChooseUserTemplateList", users)
        End Using
    End Function

    ''' <summary>
    ''' The model is the dispensaries returned by GetRemainingDispensariesForUser for the given
    ''' user, and ShowDefault is always set.
    ''' </summary>
    Function GetUserDispensariesChooser(ByVal userId As String) As PartialViewResult
        Using db As New ApplicationDbContext
            Dim dispensaries As List(Of Dispensary) = db.GetRemainingDispensariesForUser(userId)

            ViewBag.ShowDefault = True
            ' indicate whether to default the default dispensary setting
            If dispensaries.Count = db.Dispensaries.Count Then
                ViewBag.IsDefault = True
            Else
                ViewBag.IsDefault = False
            End If

            Return PartialView("ChooseDispensariesList", dispensaries)
        End Using
    End Function

    Function GetUserWardsChooser(ByVal userId As String) As PartialViewResult
        Using db As New ApplicationDbContext
            Dim wards As List(Of Ward) = db.GetRemainingWardsForUser(userId)

            ' Finds the user's UserWards row flagged IsDefault and projects it to a SelectListItem
            ' of ward description and id; it is Nothing when no row is flagged, and FirstOrDefault
            ' takes one if several are.
            Dim defaultWard = (From w In db.UserWards
                               Where w.PTSUserId = userId And w.IsDefault = True).Select _
                               (Function(dd) New System.Web.Mvc.SelectListItem() With _
                               {.Text = dd.Ward.Description, .Value = dd.WardID.ToString()}).FirstOrDefault

            ViewBag.defaultWard = defaultWard

            Return PartialView("ChooseWardsList", wards)
        End Using
    End Function

    ''' <summary>
    ''' userIDs is a comma-separated list of ids, and any id that GetUserDetails does not resolve is
    ''' skipped without an entry or error.
    ''' </summary>
    Function GetUserRegistration(ByVal userIDs As String) As PartialViewResult
        Using db As New ApplicationDbContext
            Dim regList As New List(Of RegistrationConfirmationViewModel)

            Dim arrUsers() As String = Split(userIDs, ",")
            For Each u In arrUsers
                Dim newUser As PTSUser = db.GetUserDetails(u, False)
                If Not IsNothing(newUser) Then
                    Dim rcvm As New RegistrationConfirmationViewModel With {.Name = newUser.Name, .RegistrationConfirmationViewModelId = newUser.Id,
                        .WindowsLogon = newUser.Logins.Select(Function(w) w.ProviderKey).FirstOrDefault}
                    rcvm.RegistrationType = RegistrationConfirmationViewModel.RegistrationTypes.ConfirmUser

                    ' Add in default options
                    With rcvm
                        ' Every model starts with exactly these two options, confirm and deny,
                        ' both with an empty AssociatedUserId because they act on the new user
                        ' itself.
                        .RegistrationOptions.Add(New RegistrationOption With {.RegistrationType = RegistrationConfirmationViewModel.RegistrationTypes.ConfirmUser,
                                                    .Description = My.Resources.DisplayResources.ConfirmRegistration, .AssociatedUserId = ""})
                        .RegistrationOptions.Add(New RegistrationOption With {.RegistrationType = RegistrationConfirmationViewModel.RegistrationTypes.DeleteUser,
                                                    .Description = My.Resources.DisplayResources.DenyRegistration, .AssociatedUserId = ""})

                        ' If there are any existing users, see if this new user can be allocated a GW id
                        If rcvm.WindowsLogon <> "" And db.GetAppSetting("SECMODE") <> "P" Then
                            ' find the windows id of the new user
                            Dim defaultWardId = db.GetWard((From w In newUser.UserWards Where w.IsDefault Select w.WardID).FirstOrDefault, False)
                            ' Resolves the Windows logon against the current domain to its
                            ' SamAccountName, which is used only in the option descriptions.
                            Dim gwId As String = UserPrincipal.FindByIdentity(New PrincipalContext(ContextType.Domain), rcvm.WindowsLogon).SamAccountName

                            ' offer each other user of the default ward as a target for this logon
                            For Each w In defaultWardId.UserWards
                                ' The new user is excluded, so each other member of the default
                                ' ward becomes one extra option; with three users in the ward, two
                                ' are added, their text having {0} set to gwId and {1} to that
                                ' user's name.
                                If w.PTSUser.Id <> newUser.Id Then
                                    .RegistrationOptions.Add(New RegistrationOption With {.RegistrationType = RegistrationConfirmationViewModel.RegistrationTypes.AllocateLogonToExistingUser,
                                                                .Description = My.Resources.DisplayResources.AllocateLogonToUser.Replace("{0}", gwId).Replace("{1}", w.PTSUser.Name),
                                                                .AssociatedUserId = w.PTSUser.Id})
                                End If
                            Next
                        End If
                    End With
                    regList.Add(rcvm)
                End If
            Next

            Return PartialView("UserRegistration", regList)
        End Using
    End Function

    <HttpPost>
    Function RegisterUsers(ByVal regusers() As RegistrationConfirmationViewModel) As ActionResult
        ' Only callers whose "USERS" claim has the value "ADMIN" get past this check; everyone
        ' else receives 403 before anything is changed.
        If Not (TryCast(User.Identity, ClaimsIdentity)).Claims.Where(Function(c) c.Type = "USERS").Select(Function(c) c.Value).FirstOrDefault() = "ADMIN" Then

            Return New HttpStatusCodeResult(System.Net.HttpStatusCode.Forbidden)
        End If
        Dim userManager = HttpContext.GetOwinContext().GetUserManager(Of ApplicationUserManager)()
        ' Failures are collected here as each message followed by ", ", so one failing user does
        ' not stop the rest of the batch.
        Dim errorMessage = ""
        Using db As New ApplicationDbContext
            For Each u In regusers
                ' The action taken depends only on the posted RegistrationType; the
                ' RegistrationOptions list is not read here.
                Select Case u.RegistrationType
                    Case RegistrationConfirmationViewModel.RegistrationTypes.ConfirmUser
                        ' A user that cannot be found is skipped silently and adds nothing to
                        ' errorMessage.
                        Dim appUser As PTSUser = userManager.FindById(u.RegistrationConfirmationViewModelId)
                        If Not IsNothing(appUser) Then
                            ' Send registration confirmation email 
                            Try
                                Dim strDispensaries As String = ""
                                ' Builds the contact block from every non-empty
                                ' ContactInformation, each followed by "<br/>", e.g.
                                ' "A<br/>B<br/>" for two contacts.
                                For Each contact In db.Dispensaries.[Select](Function(d) d.ContactInformation)
                                    If contact <> "" Then
                                        strDispensaries = strDispensaries & contact & "<br/>"
                                    End If
                                Next
                                ' Clearing LockoutEndDateUtc ends any lockout, and Update saves it
                                ' before the email is sent. A failed email therefore still leaves
                                ' the user confirmed.
                                appUser.LockoutEndDateUtc = Nothing

                                userManager.Update(appUser)
                                ' The subject is the app title plus REGCS. The REGCB body gets {0}
                                ' name, {1} a link to the URL setting, {2} user name, {3} email
                                ' and {4} the contact block.
                                userManager.SendEmail(appUser.Id, My.Resources.DisplayResources.AppLongTitle & " " & db.GetAppSetting("REGCS"),
                                                      db.GetAppSetting("REGCB").Replace("{0}", appUser.Name).Replace("{1}", "<a href='" & db.GetAppSetting("URL") & "'>" &
                                                                                db.GetAppSetting("URL") & "</a>").Replace("{2}", appUser.UserName).Replace("{3}", appUser.Email).Replace("{4}", strDispensaries))
                            Catch ex As Exception
                                ' send error email 
                                ErrorSignal.FromCurrentContext.Raise(ex)
                                errorMessage = errorMessage & ex.Message & ", "
                            End Try
                        End If
                    Case RegistrationConfirmationViewModel.RegistrationTypes.DeleteUser
                        Dim appUser As PTSUser = userManager.FindById(u.RegistrationConfirmationViewModelId)
                        If Not IsNothing(appUser) Then
                            ' Send registration deny email 
                            Dim strDispensaries As String = ""
                            For Each contact In db.Dispensaries.[Select](Function(d) d.ContactInformation)
                                If contact <> "" Then
                                    strDispensaries = strDispensaries & contact & "<br/>"
                                End If
                            Next
                            Try
                                ' The deny email is sent first, so if sending throws, the user is
                                ' not deleted and the error is reported instead.
                                userManager.SendEmail(appUser.Id, db.GetAppSetting("REGDS"),
                                                      db.GetAppSetting("REGDB").Replace("{0}", appUser.Name).Replace("{1}", strDispensaries))
                                DeleteConfirm(appUser.Id)
                            Catch ex As Exception
                                ' send error email 
                                ErrorSignal.FromCurrentContext.Raise(ex)
                                errorMessage = errorMessage & ex.Message & ", "
                            End Try
                        End If
                    Case RegistrationConfirmationViewModel.RegistrationTypes.AllocateLogonToExistingUser
                        Dim fromUser As PTSUser = userManager.FindById(u.RegistrationConfirmationViewModelId)
                        Dim existingUser As PTSUser = userManager.FindById(u.AssociatedUserId)

                        ' The domain lookup runs before the null checks, and its SamAccountName
                        ' fills {2} of the email body.
                        Dim gwId As String = UserPrincipal.FindByIdentity(New PrincipalContext(ContextType.Domain), u.WindowsLogon).SamAccountName

                        If Not IsNothing(fromUser) And Not IsNothing(existingUser) Then
                            ' copy login details from new user to existing user
                            ' Send registration confirmation email 
                            Dim strDispensaries As String = ""
                            For Each contact In db.Dispensaries.[Select](Function(d) d.ContactInformation)
                                If contact <> "" Then
                                    strDispensaries = strDispensaries & contact & "<br/>"
                                End If
                            Next
                            Try
                                ' The email goes to the new account's address while it still
                                ' exists. The REGOUS subject and REGOUB body follow the same
                                ' placeholder scheme as the confirmation email.
                                userManager.SendEmail(fromUser.Id, My.Resources.DisplayResources.AppLongTitle & " " & db.GetAppSetting("REGOUS"),
                                                      db.GetAppSetting("REGOUB").Replace("{0}", fromUser.Name).Replace("{1}",
                                                      "<a href='" & db.GetAppSetting("URL") & "'>" & db.GetAppSetting("URL") & "</a>").Replace("{2}", gwId).Replace("{3}", existingUser.Name).Replace("{4}", strDispensaries))
                                ' remove the new user and add its login to the existing user
                                DeleteConfirm(fromUser.Id)

                                ' After the new account is deleted, its Windows logon is attached
                                ' to the existing user as a "Windows" login and saved through
                                ' Update. If the deletion throws, the logon is not moved.
                                Dim l As New IdentityUserLogin
                                l.LoginProvider = "Windows"
                                l.ProviderKey = u.WindowsLogon
                                l.UserId = existingUser.Id
                                existingUser.Logins.Add(l)
                                userManager.Update(existingUser)
                            Catch ex As Exception
                                ' send error email 
                                ErrorSignal.FromCurrentContext.Raise(ex)
                                errorMessage = errorMessage & ex.Message & ", "
                            End Try
                        End If
                End Select
            Next
            ' Any failure returns success False with the joined messages, e.g. "msgA, msgB, ".
            ' Requests already completed earlier in the loop stay in effect.
            If errorMessage <> "" Then
                Return Json(New With {.success = False, .[error] = errorMessage}, JsonRequestBehavior.AllowGet)
            End If

            Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)

        End Using
    End Function
#End Region

#Region "Change password"
    ''' <summary>
    ''' Only passes confirmCurrent to the PasswordReset partial through ViewBag; nothing is read
    ''' from the context.
    ''' </summary>
    Function GetPasswordReset(ByVal confirmCurrent As Boolean) As PartialViewResult
        Using db As New ApplicationDbContext

            ViewBag.confirmCurrent = confirmCurrent
            Return PartialView("PasswordReset")
        End Using
    End Function

#End Region

#Region "Helper"

    ''' <summary>
    ''' Checks that a password is not in the password history of a user
    ''' </summary>
    ''' <returns>True if the password may be used</returns>
    Private Function CheckPreviousPasswords(ByVal userID As String, ByVal passwordToCheck As String) As Boolean
        ' The user manager is needed for its PasswordHasher, since stored history entries are
        ' hashes and not plain text.
        Dim userManager = HttpContext.GetOwinContext().GetUserManager(Of ApplicationUserManager)()
        Using db As New ApplicationDbContext
            ' Password reuse is allowed.
            If db.GetAppSetting("PWDREUSE") = "True" Then
                Return True
            End If
            Dim appUser = db.GetUserDetails(userID, False)
            ' An unknown user id makes the password unusable rather than skipping the check.
            If IsNothing(appUser) Then
                Return False
            End If

            ' reject any password found in the history
            For Each p In appUser.PasswordHistory
                ' VerifyHashedPassword checks the candidate against each stored hash in turn, and
                ' the first match rejects the password.
                If userManager.PasswordHasher.VerifyHashedPassword(p.HashedPassword, passwordToCheck) = PasswordVerificationResult.Success Then
                    Return False
                End If
            Next
            ' Reached when no history entry matches, including when the history is empty.
            Return True
        End Using
    End Function

#End Region

End Class
End Namespace
