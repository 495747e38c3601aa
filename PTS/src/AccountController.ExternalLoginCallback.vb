Imports System.Web
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin.Security
Imports PTSModels
Imports System.Data.Entity
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http.Description
Imports Swashbuckle.Swagger
Imports Elmah
Imports System.DirectoryServices.AccountManagement

Partial Public Class AccountController
    Inherits System.Web.Mvc.Controller

    ' GET: /Account/ExternalLoginCallback
    <AllowAnonymous>
    Public Async Function ExternalLoginCallback(returnUrl As String) As Task(Of ActionResult)

        Dim loginInfo As ExternalLoginInfo
        ' Only the exact text "True" turns verbose logging on. "true" or any other value
        ' leaves it off.
        Dim Verbose As Boolean = IIf(db.GetAppSetting("VERBOSELOG") = "True", True, False)

        Try
            If Verbose Then
                ' Verbose progress messages are raised through ELMAH as HttpExceptions so they
                ' appear in the error log without being thrown. The empty Catch keeps a
                ' logging failure from stopping the login.
                ErrorSignal.FromCurrentContext.Raise(New HttpException("Attempting Windows Login..."))
            End If
        Catch ex As Exception

        End Try


        'We don't need the links for audit entries, as we've not successfully logged in.
        Dim UserAudit As UserAudit = Nothing
        ' The mode is read once per request and decides every branch below. "AD" and "MAD" use
        ' the domain checks, "W" never offers the Login page, and "M" and "P" always do.
        Dim secmode As String = db.GetAppSetting("SECMODE")

        loginInfo = Await AuthenticationManager.GetExternalLoginInfoAsync()
        ' Declared above Retry so the count survives the GoTo. A first creation gives Attempts
        ' = 1 and one more pass; creation reached a second time gives Attempts = 2 and the
        ' loop stops.
        Dim Attempts As Integer = 0

        If loginInfo Is Nothing Then
            Try
                If Verbose Then
                    ErrorSignal.FromCurrentContext.Raise(New HttpException("No loginInfo - redirecting to Login page."))
                End If
            Catch ex As Exception

            End Try

            ' No external sign-in is available to complete, so nothing is audited.
            Return RedirectToAction("Login", New With {.returnUrl = returnUrl})
        End If

' After an account is created from directory details, execution jumps back here. The external
' sign-in and the user lookup below run again against the new account.
Retry:
        Dim result As SignInStatus = Await SignInManager.ExternalSignInAsync(loginInfo, isPersistent:=False)
        Try
            If Verbose Then
                ErrorSignal.FromCurrentContext.Raise(New HttpException("Signing in returned result of " + result.ToString))
            End If
        Catch ex As Exception

        End Try

        Try
            ' Sign in the user with this external login provider if the user already has a login
            Dim user As PTSUser

            ' This is Nothing when no local account holds this provider key. The Case Else
            ' branch uses that to choose between refusing an existing account and creating a
            ' new one.
            user = (From u In db.Users, l In u.Logins Where l.ProviderKey = loginInfo.Login.ProviderKey Select u).FirstOrDefault()

            Select Case result
                Case SignInStatus.Success
                    ' Security groups are only rechecked in the domain modes. Other modes
                    ' accept the existing local roles as they are.
                    If secmode = "AD" Or secmode = "MAD" Then
                        'As we are in domain, we should check that the security groups a user is a 
                        'member of hasn't changed
                        Try
                            If Verbose Then
                                ErrorSignal.FromCurrentContext.Raise(New HttpException("Checking " & loginInfo.DefaultUserName & "'s security groups for changes..."))
                            End If
                        Catch ex As Exception

                        End Try

                        ' The lookup is by DefaultUserName, and a Nothing result means none of
                        ' the user's groups maps to a job role.
                        Dim dom = PTSModels.PTSHelpers.GetDomainUserMap(loginInfo.DefaultUserName)
                        If IsNothing(dom) Then
                            'Should never happen but would mean that the user is no longer a member of
                            'A security group that has permissions to be in PTS. As we use the PTSUser.PTSActiveDirectoryToJobRoleMapID
                            'foreign key in the user table then for this bit of processing to occur,
                            'we should always have a mapping - meaning the ONLY way we should end up here
                            'is if the array of security group SIDs that are passed by ADFS does not match
                            'any of those that are in the PTSActiveDirectoryToJobRoleMap table. Just in
                            'case though, if this does ever occur, delete the user so they get recreated
                            'next time they log in.
                            Try
                                If Verbose Then
                                    ErrorSignal.FromCurrentContext.Raise(New HttpException(loginInfo.DefaultUserName & " is no longer allocated to any security groups that can access PTS so attempting to delete their account... "))
                                End If
                            Catch ex As Exception

                            End Try

                            DeleteADUser(user.Id)
                            AuthenticationManager.SignOut(DefaultAuthenticationTypes.ApplicationCookie)
                            ' In "MAD" mode a failed domain check falls back to the Login
                            ' page, and in "AD" mode it ends at ExternalLoginFailure. Every
                            ' failure branch below keeps the same split.
                            If secmode = "MAD" Then
                                ' No PTSUserID is set, because the account has just been
                                ' deleted and the attempt did not log in.
                                UserAudit = New UserAudit
                                UserAudit.UserName = loginInfo.DefaultUserName
                                UserAudit.AuditEvent = PTSModels.UserAudit.UserAuditEventType.FailedWindowsLogin
                                UserAudit.IpAddress = PTSShared.GetIPAddress()

                                Return RedirectToAction("Login", New With {.returnUrl = returnUrl})
                            Else
                                UserAudit = New UserAudit
                                UserAudit.UserName = loginInfo.DefaultUserName
                                UserAudit.AuditEvent = PTSModels.UserAudit.UserAuditEventType.FailedWindowsLogin
                                UserAudit.IpAddress = PTSShared.GetIPAddress()

                                Return RedirectToAction("ExternalLoginFailure")
                            End If
                        End If

                        ' Roles are only resynchronised when the directory now maps the user
                        ' to a different job role map ID. An unchanged mapping skips straight
                        ' to the normal success path.
                        If dom.PTSActiveDirectoryToJobRoleMapID <> user.PTSActiveDirectoryToJobRoleMapID Then
                            'We know that we need to sync the local account with the new AD Security groups
                            Dim result2 = AmendUserFromADInfo(user.Id, loginInfo, dom)
                            ' A Nothing result from AmendUserFromADInfo is treated as a
                            ' refusal and audited as an unauthorised attempt.
                            If Not IsNothing(result2) Then
                                ' The sign-in above was issued before the account was amended.
                                ' Redirecting here restarts the login rather than continuing
                                ' with it.
                                Return RedirectToAction("WindowsLogin", New With {.returnUrl = returnUrl})
                            Else
                                AuthenticationManager.SignOut(DefaultAuthenticationTypes.ApplicationCookie)
                                If secmode = "MAD" Then
                                    UserAudit = New UserAudit
                                    UserAudit.UserName = loginInfo.DefaultUserName
                                    UserAudit.AuditEvent = PTSModels.UserAudit.UserAuditEventType.FailedWindowsLogin
                                    UserAudit.IpAddress = PTSShared.GetIPAddress()

                                    Return RedirectToAction("Login", New With {.returnUrl = returnUrl})
                                Else
                                    UserAudit = New UserAudit
                                    UserAudit.UserName = loginInfo.DefaultUserName
                                    UserAudit.AuditEvent = PTSModels.UserAudit.UserAuditEventType.FailedWindowsLogin
                                    UserAudit.IpAddress = PTSShared.GetIPAddress()

                                    Return RedirectToAction("ExternalLoginFailure")
                                End If
                            End If
                        End If
                        Try
                            If Verbose Then
                                ErrorSignal.FromCurrentContext.Raise(New HttpException("No changes to " & loginInfo.DefaultUserName & "'s security group mappings."))
                            End If
                        Catch ex As Exception

                        End Try

                    End If

                    Dim msg As String
                    msg = My.Resources.DisplayResources.AutomaticLogon
                    msg = msg.Replace("{0}", user.Name)
                    ' ProviderKey is a Windows SID, looked up in the directory for its account
                    ' name. If that throws, the outer Catch sends the user to Login, and no
                    ' audit entry is written because UserAudit is still Nothing here.
                    msg = msg.Replace("{1}", UserPrincipal.FindByIdentity(New PrincipalContext(ContextType.Domain), CStr(loginInfo.Login.ProviderKey)).SamAccountName)
                    ' The backslash in DOMAIN\name is stored as the entity &#92;. The TempData
                    ' message must therefore be written out without further HTML encoding to
                    ' display correctly.
                    msg = msg.Replace("\", "&#92;")
                    TempData("WindowsLogon") = msg

                    ' Only successful, locked-out and verification-required attempts link the
                    ' audit row to the account through PTSUserID.
                    UserAudit = New UserAudit
                    UserAudit.PTSUserID = user.Id
                    UserAudit.UserName = loginInfo.DefaultUserName
                    UserAudit.AuditEvent = PTSModels.UserAudit.UserAuditEventType.WindowsLogin
                    UserAudit.IpAddress = PTSShared.GetIPAddress()

                    Try
                        If Verbose Then
                            ErrorSignal.FromCurrentContext.Raise(New HttpException(loginInfo.DefaultUserName & " successfully logged on."))
                        End If
                    Catch ex As Exception

                    End Try


                    Return RedirectToLocal(returnUrl)
                Case SignInStatus.LockedOut
                    Try
                        If Verbose Then
                            ErrorSignal.FromCurrentContext.Raise(New HttpException(loginInfo.DefaultUserName & " is locked out."))
                        End If
                    Catch ex As Exception

                    End Try

                    UserAudit = New UserAudit
                    UserAudit.PTSUserID = user.Id
                    UserAudit.UserName = loginInfo.DefaultUserName
                    UserAudit.AuditEvent = PTSModels.UserAudit.UserAuditEventType.FailedWindowsLogin
                    UserAudit.IpAddress = PTSShared.GetIPAddress()

                    Return RedirectToAction("Lockout")
                Case SignInStatus.RequiresVerification
                    Try
                        If Verbose Then
                            ErrorSignal.FromCurrentContext.Raise(New HttpException(loginInfo.DefaultUserName & " requires further verification."))
                        End If
                    Catch ex As Exception

                    End Try

                    UserAudit = New UserAudit
                    UserAudit.PTSUserID = user.Id
                    UserAudit.UserName = loginInfo.DefaultUserName
                    UserAudit.AuditEvent = PTSModels.UserAudit.UserAuditEventType.FailedWindowsLogin
                    UserAudit.IpAddress = PTSShared.GetIPAddress()

                    ' RememberMe is False so the verification step never makes the sign-in
                    ' persistent, matching isPersistent:=False above.
                    Return RedirectToAction("SendCode", New With {.ReturnUrl = returnUrl, .RememberMe = False})
                Case Else
                    ' If the user does not have an account, then prompt the user to create an account
                    ViewData("ReturnUrl") = returnUrl


                    ' The account exists, but sign-in did not succeed, so no second account is
                    ' created. Outside "W" and "AD" the user may still try the Login page.
                    If Not IsNothing(user) Then
                        If secmode <> "W" And secmode <> "AD" Then
                            Try
                                If Verbose Then
                                    ErrorSignal.FromCurrentContext.Raise(New HttpException(loginInfo.DefaultUserName & " failed to log in; redirecting to username/password login."))
                                End If
                            Catch ex As Exception

                            End Try


                            'We don't need the links for audit entries, as we've not successfully logged in.
                            UserAudit = New UserAudit
                            UserAudit.UserName = loginInfo.DefaultUserName
                            UserAudit.AuditEvent = PTSModels.UserAudit.UserAuditEventType.FailedWindowsLogin
                            UserAudit.IpAddress = PTSShared.GetIPAddress()

                            Return RedirectToAction("Login", New With {.returnUrl = returnUrl})
                        Else
                            Try
                                If Verbose Then
                                    ErrorSignal.FromCurrentContext.Raise(New HttpException(loginInfo.DefaultUserName & " failed to log in and is NOT being redirected."))
                                End If
                            Catch ex As Exception

                            End Try

                            UserAudit = New UserAudit
                            UserAudit.UserName = loginInfo.DefaultUserName
                            UserAudit.AuditEvent = PTSModels.UserAudit.UserAuditEventType.FailedWindowsLogin
                            UserAudit.IpAddress = PTSShared.GetIPAddress()

                            Return RedirectToAction("ExternalLoginFailure")

                        End If
                    End If

                    ' This path is only reached when no local account has this login.
                    Select Case secmode
                        Case "M", "P"
                            Return RedirectToAction("Login", New With {.returnUrl = returnUrl})
                        Case "W"
                            Return RedirectToAction("ExternalLoginFailure")
                        Case "AD", "MAD"
                            'Let's see if we can create a user account for them with info gleaned from AD
                            If Not IsNothing(CreateUserFromADInfo(loginInfo)) Then
                                'This should just pull the correct user account and sign them in.
                                'do NOT re-display the page if 5 minutes has expired - it's more 
                                'likely that the user has a disabled account if we end up in an
                                'infinite loop.
                                Attempts = Attempts + 1
                                If Attempts < 2 Then
                                    GoTo Retry
                                Else
                                    If secmode = "MAD" Then
                                        UserAudit = New UserAudit
                                        UserAudit.UserName = loginInfo.DefaultUserName
                                        UserAudit.AuditEvent = PTSModels.UserAudit.UserAuditEventType.FailedWindowsLogin
                                        UserAudit.IpAddress = PTSShared.GetIPAddress()
                                        Return RedirectToAction("Login", New With {.returnUrl = returnUrl})
                                    Else
                                        UserAudit = New UserAudit
                                        UserAudit.UserName = loginInfo.DefaultUserName
                                        UserAudit.AuditEvent = PTSModels.UserAudit.UserAuditEventType.FailedWindowsLogin
                                        UserAudit.IpAddress = PTSShared.GetIPAddress()
                                        Return RedirectToAction("ExternalLoginFailure")
                                    End If

                                End If
                            End If
                            If secmode = "MAD" Then
                                UserAudit = New UserAudit
                                UserAudit.UserName = loginInfo.DefaultUserName
                                UserAudit.AuditEvent = PTSModels.UserAudit.UserAuditEventType.FailedWindowsLogin
                                UserAudit.IpAddress = PTSShared.GetIPAddress()
                                Return RedirectToAction("Login", New With {.returnUrl = returnUrl})
                            Else
                                UserAudit = New UserAudit
                                UserAudit.UserName = loginInfo.DefaultUserName
                                UserAudit.AuditEvent = PTSModels.UserAudit.UserAuditEventType.FailedWindowsLogin
                                UserAudit.IpAddress = PTSShared.GetIPAddress()
                                Return RedirectToAction("ExternalLoginFailure")
                            End If
                        Case Else

                    End Select

            End Select
        Catch ex As Exception
            ' Any exception in the checks above ends at the Login page, whatever the mode.
            Return RedirectToAction("Login", New With {.returnUrl = returnUrl})
        Finally
            Try
                If Not IsNothing(UserAudit) Then
                    db.UserAudits.Add(UserAudit)
                    db.SaveChanges()
                End If
            Catch ex As Exception

            End Try
        End Try
    End Function

End Class
