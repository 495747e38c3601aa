' Provisions application users from Windows logins using Active Directory data and a job-role map
' looked up by username. CreateUserFromADInfo builds a new user from the directory principal,
' copies dispensary or ward memberships, claims and views from the map, creates it through the
' OWIN user manager and links the Windows login. AmendUserFromADInfo re-applies a map to an
' existing user when the stored map ID differs: it deletes the old memberships, views and claims,
' then attaches new ones. Both methods work through the shared db context and return a user
' reloaded by GetUserDetails, or Nothing when no map, user or account results.
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin.Security
Imports System.Data.Entity
Imports System.DirectoryServices.AccountManagement
Imports System.IO
Imports System.Security.Claims
Imports System.Web
Imports PTSPatientLookup
Imports Swashbuckle.Swagger.Annotations
Imports System.Web.Configuration

Partial Public Class AccountController
    Inherits System.Web.Mvc.Controller
    ''' <summary>
    ''' Shared Entity Framework context for both methods. It must be assigned before either runs,
    ''' because both read app settings, load users and save changes through it.
    ''' </summary>
    Private db As PTSModels.ApplicationDbContext

    ''' <summary>
    ''' Returns the user unchanged when its stored map ID already matches, the rebuilt and reloaded
    ''' user when it differs, and Nothing when map is Nothing or no user is found for id.
    ''' </summary>
    Private Function AmendUserFromADInfo(id As String, LoginInfo As ExternalLoginInfo, map As PTSModels.PTSActiveDirectoryToJobRoleMap) As PTSModels.PTSUser
        Dim ThisUser As PTSModels.PTSUser
        Dim VERBOSELOG As Boolean
        Dim i As Integer

        If Not IsNothing(map) Then
            ' Only the exact string "True" turns on verbose logging, so a value such as "true" or
            ' a missing setting leaves it off.
            VERBOSELOG = IIf(db.GetAppSetting("VERBOSELOG") = "True", True, False)
            ' The empty Catch swallows any failure while logging, so a logging problem cannot stop
            ' the amendment.
            Try
                If VERBOSELOG Then
                    Elmah.ErrorSignal.FromCurrentContext().Raise(New Web.HttpException(LoginInfo.DefaultUserName + "'s PTS Role map has changed, ammending user..."))
                End If
            Catch ex As Exception
            End Try
            ThisUser = db.GetUserDetails(id, True)
            ' A missing user yields Nothing without any database change.
            If Not IsNothing(ThisUser) Then
                ' Comparing map IDs is what stops a repeat login with the same map from wiping and
                ' rebuilding the user each time.
                If ThisUser.PTSActiveDirectoryToJobRoleMapID <> map.PTSActiveDirectoryToJobRoleMapID Then
                    'OK OK out with the old?
                    For i = ThisUser.UserDispensaries.Count - 1 To 0 Step -1
                        ' The loop counts down from the end, so if removing an entity also drops
                        ' it from the user's collection, the indexes still to visit do not shift.
                        Dim thisDisp = ThisUser.UserDispensaries(i)
                        db.UserDispensaries.Remove(thisDisp)
                    Next
                    For i = ThisUser.UserWards.Count - 1 To 0 Step -1
                        Dim thisWard = ThisUser.UserWards(i)
                        db.UserWards.Remove(thisWard)
                    Next
                    For i = ThisUser.UserViews.Count - 1 To 0 Step -1
                        Dim thisView = ThisUser.UserViews(i)
                        db.UserViews.Remove(thisView)
                    Next
                    For i = ThisUser.Claims.Count - 1 To 0 Step -1
                        Dim thisClaim = ThisUser.Claims(i)
                        ' Claims are removed by marking their tracked entry Deleted rather than
                        ' through a context set.
                        db.Entry(Of IdentityUserClaim)(thisClaim).State = EntityState.Deleted
                    Next
                    ' The deletions are committed before anything new is attached, so the second
                    ' save below only inserts the new rows.
                    db.SaveChanges()
                    'Attach the new
                    If map.JobRole.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(c) c.ClaimValue).FirstOrDefault() = "True" Then
                        'This user is staff, so can sign in to dispensaries, not wards
                        'Stick them in a dispensary...
                        ThisUser.UserDispensaries = New List(Of PTSModels.UserDispensary)
                        ' Each dispensary in the map gets a row, but only the one whose ID equals
                        ' DefaultWardOrDispensaryID is flagged as default and shown on the
                        ' homepage. For example, with dispensaries 3 and 5 and a default of 5,
                        ' only row 5 has both flags True.
                        For Each disp As PTSModels.Dispensary In map.Dispensaries
                            Dim userdisp = New PTSModels.UserDispensary With {.DispensaryID = disp.DispensaryID, .isDefault = IIf(map.DefaultWardOrDispensaryID = disp.DispensaryID, True, False), .PTSUserId = ThisUser.Id, .displayOnHomepage = IIf(map.DefaultWardOrDispensaryID = disp.DispensaryID, True, False)}
                            ThisUser.UserDispensaries.Add(userdisp)
                        Next
                    Else
                        'Stick them in a ward...
                        ThisUser.UserWards = New List(Of PTSModels.UserWard)
                        ' Ward branch: the same default ID is compared against ward IDs here, so
                        ' the map's single default field serves whichever kind of location the
                        ' role uses.
                        For Each ward As PTSModels.Ward In map.Wards
                            Dim userward = New PTSModels.UserWard With {.WardID = ward.WardID, .IsDefault = IIf(map.DefaultWardOrDispensaryID = ward.WardID, True, False), .PTSUserId = ThisUser.Id}
                            ThisUser.UserWards.Add(userward)
                        Next
                    End If
                    'And sort out the rest
                    For Each claim In map.JobRole.Claims
                        ' Every claim on the job role is copied, including the DISPENSARYSTAFF
                        ' claim that chose the branch above.
                        ThisUser.Claims.Add(New IdentityUserClaim With {.ClaimType = claim.ClaimType, .ClaimValue = claim.ClaimValue, .UserId = ThisUser.Id})
                    Next
                    ' Views are copied as new entities that keep the template's tab, order and
                    ' default flag but belong to this user.
                    For Each view As PTSModels.UserView In map.JobRole.UserViews
                        ThisUser.UserViews.Add(New PTSModels.UserView With {.IsDefault = view.IsDefault, .PTSUserID = ThisUser.Id, .TabIndex = view.TabIndex, .HomepageTabID = view.HomepageTabID})
                    Next
                    ThisUser.JobRoleID = map.JobRoleID
                    ' Storing the new map ID makes the next call with this map take the "same
                    ' role" path.
                    ThisUser.PTSActiveDirectoryToJobRoleMapID = map.PTSActiveDirectoryToJobRoleMapID
                    db.SaveChanges()
                    ' Reloads the user so the caller gets the saved state rather than the
                    ' in-memory object that was just built.
                    ThisUser = db.GetUserDetails(ThisUser.Id, False)
                    AmendUserFromADInfo = ThisUser

                Else
                    'Same role - leave them alone...
                    AmendUserFromADInfo = ThisUser
                End If
            Else
                AmendUserFromADInfo = Nothing
            End If
        Else
            AmendUserFromADInfo = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the new, reloaded user, or Nothing when no map exists, creation fails or any step
    ''' throws. All exceptions are logged, and the directory objects are always disposed.
    ''' </summary>
    Private Function CreateUserFromADInfo(LoginInfo As ExternalLoginInfo) As PTSModels.PTSUser
        Dim userName As String


        userName = LoginInfo.ExternalIdentity.GetUserName()
        Dim context As PrincipalContext = Nothing
        Dim userPrincipal As UserPrincipal = Nothing
        Dim VERBOSELOG As Boolean
        VERBOSELOG = IIf(db.GetAppSetting("VERBOSELOG") = "True", True, False)
        Try
            ' ADCONTEXT set to "MACHINE" searches the local machine's accounts. Any other value,
            ' including a missing one, searches the domain.
            If db.GetAppSetting("ADCONTEXT") = "MACHINE" Then
                context = New PrincipalContext(ContextType.Machine)
            Else
                context = New PrincipalContext(ContextType.Domain)
            End If

            Try
                If VERBOSELOG Then
                    Elmah.ErrorSignal.FromCurrentContext().Raise(New Web.HttpException("Attempting to create PTS user from AD username " + userName))
                End If
            Catch ex As Exception
            End Try
            Dim newUser As PTSModels.PTSUser
            ' If no principal is found, reading its name properties below throws, and the outer
            ' Catch logs the error so the function returns Nothing.
            userPrincipal = UserPrincipal.FindByIdentity(context, userName)
            ' A hash of a random GUID gives the account a password nobody knows, so in practice it
            ' is used through the linked Windows login.
            Dim hasher As New PasswordHasher
            Dim userManager = HttpContext.GetOwinContext().GetUserManager(Of ApplicationUserManager)()

            ' Without a map for this username no account is created.
            Dim map = PTSModels.PTSHelpers.GetDomainUserMap(userName)
            If Not IsNothing(map) Then

                Dim fullname As String = ""
                ' The display name is used when either name part is missing. Otherwise, for
                ' example, GivenName "Ann" and Surname "Lee" give "Ann Lee".
                If IsNothing(userPrincipal.GivenName) Or IsNothing(userPrincipal.Surname) Then
                    'When we switched off a certain AD service it supressed the Surname and FirstName
                    'Fall back to these first time users where these are not available (usually ICT...)
                    fullname = userPrincipal.DisplayName
                Else
                    fullname = userPrincipal.GivenName + " " + userPrincipal.Surname
                End If
                ' UserName comes from GetNextUserId rather than the directory name. The directory
                ' identity is tied to the account only by the login added after creation.
                newUser = New PTSModels.PTSUser With {.AccessFailedCount = 0, .Email = userPrincipal.EmailAddress, .EmailConfirmed = False, .IsTemplate = False,
                    .JobRoleID = map.JobRoleID, .LockoutEnabled = True, .Name = fullname, .PasswordDate = Date.Now,
                    .PasswordHash = hasher.HashPassword(Guid.NewGuid().ToString()), .PhoneNumber = userPrincipal.VoiceTelephoneNumber, .TemplateUsedOnCreation = map.JobRoleID,
                    .UserName = db.GetNextUserId(), .PTSActiveDirectoryToJobRoleMapID = map.PTSActiveDirectoryToJobRoleMapID}
                'It is the ward to dispensary stuff here...
                If map.JobRole.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(c) c.ClaimValue).FirstOrDefault() = "True" Then

                    Try
                        If VERBOSELOG Then
                            Elmah.ErrorSignal.FromCurrentContext().Raise(New Web.HttpException("Allocating " + newUser.Name + " to Dispensaries..."))
                        End If
                    Catch ex As Exception
                    End Try

                    'This user is staff, so can sign in to dispensaries, not wards
                    'Stick them in a dispensary...
                    newUser.UserDispensaries = New List(Of PTSModels.UserDispensary)
                    For Each disp As PTSModels.Dispensary In map.Dispensaries
                        ' Same default rule as in AmendUserFromADInfo: only the dispensary
                        ' matching DefaultWardOrDispensaryID gets isDefault and displayOnHomepage.
                        Dim userdisp = New PTSModels.UserDispensary With {.DispensaryID = disp.DispensaryID, .isDefault = IIf(map.DefaultWardOrDispensaryID = disp.DispensaryID, True, False), .PTSUserId = newUser.Id, .displayOnHomepage = IIf(map.DefaultWardOrDispensaryID = disp.DispensaryID, True, False)}
                        newUser.UserDispensaries.Add(userdisp)
                    Next
                Else

                    'Stick them in a ward...
                    newUser.UserWards = New List(Of PTSModels.UserWard)
                    Try
                        If VERBOSELOG Then
                            Elmah.ErrorSignal.FromCurrentContext().Raise(New Web.HttpException("Allocating " + newUser.Name + " to Wards..."))
                        End If
                    Catch ex As Exception
                    End Try
                    For Each ward As PTSModels.Ward In map.Wards
                        ' Only the ward matching DefaultWardOrDispensaryID is marked as default.
                        Dim userward = New PTSModels.UserWard With {.WardID = ward.WardID, .IsDefault = IIf(map.DefaultWardOrDispensaryID = ward.WardID, True, False), .PTSUserId = newUser.Id}
                        newUser.UserWards.Add(userward)
                    Next
                End If
                'And sort out the rest
                For Each claim In map.JobRole.Claims
                    newUser.Claims.Add(New IdentityUserClaim With {.ClaimType = claim.ClaimType, .ClaimValue = claim.ClaimValue, .UserId = newUser.Id})
                Next
                For Each view As PTSModels.UserView In map.JobRole.UserViews
                    newUser.UserViews.Add(New PTSModels.UserView With {.IsDefault = view.IsDefault, .PTSUserID = newUser.Id, .TabIndex = view.TabIndex, .HomepageTabID = view.HomepageTabID})
                Next
                Try
                    ' Create is called without a password, so the user keeps the random hash set
                    ' above.
                    Dim result = userManager.Create(newUser)
                    If result.Succeeded Then
                        ' Registers the Windows provider key as an external login, so later
                        ' Windows sign-ins resolve to this account.
                        userManager.AddLogin(newUser.Id, New UserLoginInfo("Windows", LoginInfo.Login.ProviderKey))
                        ' Reloads the user from the database so the caller gets the stored related
                        ' data.
                        newUser = db.GetUserDetails(newUser.Id, False)
                        Try
                            If VERBOSELOG Then
                                Elmah.ErrorSignal.FromCurrentContext().Raise(New Web.HttpException("Successfully created PTS account for " + newUser.Name))
                            End If
                        Catch ex As Exception
                        End Try
                        CreateUserFromADInfo = newUser

                    Else
                        Try
                            If VERBOSELOG Then
                                ' A failed IdentityResult is logged only when verbose logging is
                                ' on, and the method returns Nothing.
                                Elmah.ErrorSignal.FromCurrentContext().Raise(New Web.HttpException("Unable to create PTS account for " + newUser.Name + ": " + result.ToString()))
                            End If
                        Catch ex As Exception
                        End Try

                        CreateUserFromADInfo = Nothing
                    End If
                Catch ex As Exception
                    Try
                        ' Exceptions from Create, AddLogin or the reload end up here; the account
                        ' may already exist if the failure came after Create succeeded.
                        Elmah.ErrorSignal.FromCurrentContext().Raise(New Web.HttpException("Error creating PTS account in CreateUserFromADInfo for " + newUser.Name + ": " + ex.Message))
                    Catch ex2 As Exception
                    End Try

                    CreateUserFromADInfo = Nothing
                End Try
            Else
                CreateUserFromADInfo = Nothing
            End If
        Catch ex As Exception
            Try
                ' This Catch never assigns a return value, so the function returns Nothing after
                ' logging.
                Elmah.ErrorSignal.FromCurrentContext().Raise(New Web.HttpException("Error creating PTS account in CreateUserFromADInfo: " + ex.Message))
            Catch ex2 As Exception
            End Try
        Finally
            ' Runs on every path, releasing the directory lookup objects whether creation
            ' succeeded, failed or threw.
            If Not IsNothing(userPrincipal) Then
                userPrincipal.Dispose()
            End If
            If Not IsNothing(context) Then
                context.Dispose()
            End If
        End Try
    End Function

End Class
