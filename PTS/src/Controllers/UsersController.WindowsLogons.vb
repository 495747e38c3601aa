Imports System.Data.Entity
Imports System.Net
Imports System.Security.Claims
Imports System.Security.Principal
Imports System.DirectoryServices.AccountManagement
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity.EntityFramework
Imports PTSModels
Imports PTS.My.Resources

Namespace Controllers
Partial Public Class UsersController
    Inherits Controller

    ''' <summary>
    ''' Looks up a domain account name in the current domain and returns its SID string, but only if
    ''' no PTS user already has a login with that key. Every failure, including an account that
    ''' cannot be found, ends in the Catch and returns the exception message with success set to
    ''' False.
    ''' </summary>
    Public Function GetSid(username As String) As JsonResult
        Try
            Dim sid As String
            ' The SID is rendered as a string and parsed back into a SecurityIdentifier; its
            ' string form is what gets stored as a login ProviderKey.
            Dim id As New SecurityIdentifier(UserPrincipal.FindByIdentity(New PrincipalContext(ContextType.Domain), username).Sid.ToString)
            sid = id.ToString

            ' Check not already mapped
            Using ctx As New ApplicationDbContext
                ' The match is on ProviderKey alone, whatever the LoginProvider is.
                Dim existingUser = (From l In ctx.Users, o In l.Logins Where o.ProviderKey = sid Select l).FirstOrDefault()
                If Not IsNothing(existingUser) Then
                    ' The error text is the resource message followed directly by the name of the
                    ' user who already holds the SID.
                    Return Json(New With {.success = False, .sid = "", .[error] = DisplayResources.WindowsLoginAlreadyAssigned & existingUser.Name}, JsonRequestBehavior.AllowGet)
                End If
            End Using

            Return Json(New With {.success = True, .sid = sid, .[error] = ""}, JsonRequestBehavior.AllowGet)
        Catch ex As Exception
            Return Json(New With {.success = False, .sid = "", .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
        End Try
    End Function

    ''' <summary>
    ''' Adds a "Windows" login to a user; only ADMIN callers may do this. The duplicate check is
    ''' done in GetSid, not here, so the sid is stored exactly as posted.
    ''' </summary>
    <HttpPost>
    <ValidateAntiForgeryToken>
    Function AddLoginToUser(sid As String, userId As String) As ActionResult
        Using ctx As New ApplicationDbContext
            ' ADMIN only func
            Dim userRole = TryCast(User.Identity, ClaimsIdentity).Claims.
                Where(Function(c) c.Type = "USERS").
                Select(Function(c) c.Value).
                FirstOrDefault()
            If userRole <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            Dim userToUpdate = ctx.GetUserDetails(userId, False)
            Dim login = New IdentityUserLogin With {
                .LoginProvider = "Windows",
                .ProviderKey = sid,
                .UserId = userId
            }
            userToUpdate.Logins.Add(login)
            ctx.SaveChanges()

            ' The in-memory Logins collection, now including the new login, is rendered without
            ' reloading the user.
            Return Me.PartialView("UserLoginsList", userToUpdate.Logins)
        End Using
    End Function

    ''' <summary>
    ''' Removes the first login of the user whose ProviderKey equals sid; only ADMIN callers may do
    ''' this. If there is no match, the current list is still returned.
    ''' </summary>
    Function RemoveLoginFromUser(sid As String, userId As String) As ActionResult
        Using ctx As New ApplicationDbContext
            ' ADMIN only func
            Dim userRole = TryCast(User.Identity, ClaimsIdentity).Claims.
                Where(Function(c) c.Type = "USERS").
                Select(Function(c) c.Value).
                FirstOrDefault()
            If userRole <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            Dim userToUpdate = ctx.GetUserDetails(userId, False)
            Dim loginToRemove = userToUpdate.Logins.Where(Function(l) l.ProviderKey = sid).FirstOrDefault()

            If loginToRemove IsNot Nothing Then
                ctx.Entry(loginToRemove).State = EntityState.Deleted
                ctx.SaveChanges()
            End If

            ' The user is reloaded after the delete so the partial reflects what is stored.
            userToUpdate = ctx.GetUserDetails(userId, False)
            Return Me.PartialView("UserLoginsList", userToUpdate.Logins)
        End Using
    End Function

End Class
End Namespace
