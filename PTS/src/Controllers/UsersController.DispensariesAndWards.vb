Imports System.CodeDom.Compiler
Imports System.Collections.Generic
Imports System.Data.Entity
Imports System.Linq
Imports System.Net
Imports System.Security.Claims
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Routing
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin.Security
Imports PTSModels
Imports System.Web.Script.Serialization
Imports PTS.Helpers
Imports Elmah

Namespace Controllers
Partial Public Class UsersController
    Inherits Controller

    ' POST: /Users/PasswordReset
    <HttpPost>
    Public Function PasswordReset(ByVal userId As String, ByVal newPassword As String, Optional currentPassword As String = "", Optional resettingUserId As String = "") As ActionResult
        ' The caller's own Id is read first. With nobody signed in it comes back empty or Nothing,
        ' and that decides whose rights are checked below.
        Dim signedInUserId As String = User.Identity.GetUserId()
        ' Whenever someone is signed in, their Id replaces any supplied resettingUserId. A
        ' supplied value is kept only when nobody is signed in and it equals userId. For example,
        ' signed-in "u1" posting resettingUserId "u2" for userId "u2" is checked as "u1".
        If resettingUserId = "" OrElse Not String.IsNullOrEmpty(signedInUserId) OrElse resettingUserId <> userId Then
            resettingUserId = signedInUserId
        End If
        Using _dbTran As New PTSModels.ApplicationDbContext
            ' The resetting user's rights are read from its stored record. When GetUserDetails
            ' finds nothing, the method falls through to the UnknownUser reply at the end.
            Dim resettingFullUser = _dbTran.GetUserDetails(resettingUserId, False)
            If Not IsNothing(resettingFullUser) Then
                ' When the resetting user and the target are the same, the own-password path runs
                ' and needs the current password. Otherwise the admin path runs, which needs none.
                If userId = resettingUserId Then
                    'this is reset own password
                    Dim canChangeOwnPassword As String = _dbTran.GetUserClaimValue(resettingFullUser, "PASSWORD")
                    ' Changing your own password needs the stored PASSWORD claim to be exactly
                    ' "True". A missing claim or any other value is refused before anything
                    ' changes.
                    If canChangeOwnPassword <> "True" Then
                        Return Json(New With {.success = False, .[error] = My.Resources.DisplayResources.NoPermissionToChangeOwnPassword}, JsonRequestBehavior.AllowGet)
                    End If
                    Dim manager = HttpContext.GetOwinContext().GetUserManager(Of ApplicationUserManager)()
                    ' The history check runs before any change, so a reused password leaves the
                    ' stored hash untouched. CheckPreviousPasswords passes every password when
                    ' PWDREUSE is "True" and fails for an unknown user.
                    If Not CheckPreviousPasswords(userId, newPassword) Then
                        Return Json(New With {.success = False, .[error] = My.Resources.DisplayResources.CannotReusePassword}, JsonRequestBehavior.AllowGet)
                    End If
                    ' ChangePassword checks currentPassword against the stored hash before setting
                    ' the new one. A wrong or empty current password comes back as an error result
                    ' rather than an exception.
                    Dim result = UserManagerExtensions.ChangePassword(manager, userId, currentPassword, newPassword)
                    If result Is IdentityResult.Success Then
                        'Save password history
                        Dim fullUser = _dbTran.GetUserDetails(userId, False)
                        ' History is written through this context after the manager has saved. It
                        ' takes the PasswordHash of the reloaded user and uses the same timestamp
                        ' for the user's PasswordDate and the history row, so the two agree.
                        If Not IsNothing(fullUser) Then
                            fullUser.PasswordDate = DateTime.Now
                            fullUser.PasswordHistory.Add(New PTSUserPassword With {.HashedPassword = fullUser.PasswordHash, .PasswordDate = fullUser.PasswordDate, .PTSUserID = fullUser.Id})
                            _dbTran.SaveChanges()
                        End If
                        Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
                    Else
                        ' Only the first error message from the result is returned to the caller.
                        Return Json(New With {.success = False, .[error] = result.Errors.ElementAtOrDefault(0).ToString}, JsonRequestBehavior.AllowGet)
                    End If
                Else
                    'this is reset other's password
                    'Check user has USERS claim as ADMIN
                    Dim canChangePasswords As String = _dbTran.GetUserClaimValue(resettingFullUser, "USERS")
                    ' Resetting another user's password needs the resetting user's stored USERS
                    ' claim to be "ADMIN". This reads the database record, whereas the dispensary
                    ' and ward actions below read the claim from the signed-in identity.
                    If canChangePasswords <> "ADMIN" Then
                        Return Json(New With {.success = False, .[error] = My.Resources.DisplayResources.NoPermissionToChangePasswords}, JsonRequestBehavior.AllowGet)
                    End If
                    Dim manager = HttpContext.GetOwinContext().GetUserManager(Of ApplicationUserManager)()
                    If Not CheckPreviousPasswords(userId, newPassword) Then
                        Return Json(New With {.success = False, .[error] = My.Resources.DisplayResources.CannotReusePassword}, JsonRequestBehavior.AllowGet)
                    End If
                    ' A reset token is made and spent at once, so an admin can set the new
                    ' password without knowing the old one.
                    Dim resetToken = UserManagerExtensions.GeneratePasswordResetToken(manager, userId)
                    Dim result = UserManagerExtensions.ResetPassword(manager, userId, resetToken, newPassword)
                    If result Is IdentityResult.Success Then
                        'Save password history
                        Dim fullUser = _dbTran.GetUserDetails(userId, False)
                        If Not IsNothing(fullUser) Then
                            fullUser.PasswordDate = DateTime.Now
                            ' Clearing LockoutEndDateUtc also lifts any lockout. It is the same
                            ' field RegisterUsers clears when it confirms a registration.
                            fullUser.LockoutEndDateUtc = Nothing
                            fullUser.PasswordHistory.Add(New PTSUserPassword With {.HashedPassword = fullUser.PasswordHash, .PasswordDate = fullUser.PasswordDate, .PTSUserID = fullUser.Id})
                            _dbTran.SaveChanges()
                        End If
                        Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
                    Else
                        Return Json(New With {.success = False, .[error] = result.Errors.ElementAtOrDefault(0).ToString}, JsonRequestBehavior.AllowGet)
                    End If
                End If
            Else
                ' Reached when GetUserDetails finds no user for the resetting Id.
                Return Json(New With {.success = False, .[error] = My.Resources.DisplayResources.UnknownUser}, JsonRequestBehavior.AllowGet)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Adds one dispensary link, keeps a single default and returns the refreshed list partial.
    ''' Every step after the claim check assumes userId names an existing user.
    ''' </summary>
    Function AddDispensaryToUser(userId As String, dispensaryId As Integer, isDefault As Boolean, displayOnHomepage As Boolean) As ActionResult
        Using _dbTran As New ApplicationDbContext
            'Check user has USERS claim as ADMIN
            Dim currentLoggedInUser As System.Security.Claims.ClaimsIdentity = TryCast(User.Identity, ClaimsIdentity)
            ' With no USERS claim, FirstOrDefault gives Nothing. VB compares Nothing as an empty
            ' string, so such a caller gets 403 here. The same check opens each action below.
            Dim canAmendDispensary As String = currentLoggedInUser.Claims.Where(Function(c) c.Type = "USERS").Select(Function(c) c.Value).FirstOrDefault()
            If canAmendDispensary <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            Dim targetUser = _dbTran.GetUserDetails(userId, False)
            Dim newUserDispensary As New UserDispensary With {.DispensaryID = dispensaryId, .isDefault = isDefault, .PTSUserId = userId, .displayOnHomepage = displayOnHomepage}
            ' A user with no dispensary collection gets a new list, and that first link is made
            ' default whatever isDefault says.
            If IsNothing(targetUser.UserDispensaries) Then
                'This is the user's first dispensary
                targetUser.UserDispensaries = New List(Of UserDispensary)
                newUserDispensary.isDefault = True
            End If
            ' Existing links are cleared before the new one is added, so this loop never clears
            ' the new default. Adding dispensary 4 as default to a user whose default is 2 leaves
            ' only 4 flagged.
            If newUserDispensary.isDefault Then
                For Each e In targetUser.UserDispensaries
                    e.isDefault = False
                Next
            End If
            Try
                targetUser.UserDispensaries.Add(newUserDispensary)
                _dbTran.SaveChanges()
            Catch ex As Exception
                Try
                    ' Failures in the logging call itself are swallowed, so the caller still gets
                    ' a 500 rather than the logging exception.
                    ErrorSignal.FromCurrentContext().Raise(ex)
                Catch ex2 As Exception
                    'If Elmah throws an error (Database logging failure, for example) we don't want to
                    'Stop processing what we were doing, so eat the error
                End Try
                Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
            End Try
            'Refresh dispensaries list
            targetUser = _dbTran.GetUserDetails(userId, False)
            ' The count of all dispensaries goes to the list view alongside the user's own links.
            ViewBag.noOfDispensaries = _dbTran.Dispensaries.Count
            Dim userDispensaries = targetUser.UserDispensaries.ToList()
            Return PartialView("UserDispensariesList", userDispensaries)
        End Using
    End Function

    Function RemoveDispensaryFromUser(dispensaryId As Integer, userId As String) As ActionResult
        Using _dbTran As New ApplicationDbContext
            'Check user has USERS claim as ADMIN
            Dim currentLoggedInUser As System.Security.Claims.ClaimsIdentity = TryCast(User.Identity, ClaimsIdentity)
            Dim canAmendDispensary As String = currentLoggedInUser.Claims.Where(Function(c) c.Type = "USERS").Select(Function(c) c.Value).FirstOrDefault()
            If canAmendDispensary <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            Dim targetUser = _dbTran.GetUserDetails(userId, False)
            ' Only a dispensary already linked to this user can be removed. Any other Id gives 404
            ' before anything is saved.
            Dim removedDispensary = targetUser.UserDispensaries.Find(Function(d) d.DispensaryID = dispensaryId)
            If IsNothing(removedDispensary) Then
                Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
            End If
            ' Marking the link Deleted removes its row on SaveChanges, not just its tie to the
            ' user.
            _dbTran.Entry(removedDispensary).State = EntityState.Deleted
            _dbTran.SaveChanges()
            'Refresh dispensaries list
            ViewBag.noOfDispensaries = _dbTran.Dispensaries.Count
            Dim userDispensaries = targetUser.UserDispensaries.ToList()
            Return PartialView("UserDispensariesList", userDispensaries)
        End Using
    End Function

    Function DefaultDispensaryForUser(dispensaryId As Integer, userId As String) As ActionResult
        Using _dbTran As New ApplicationDbContext
            'Check user has USERS claim as ADMIN
            Dim currentLoggedInUser As System.Security.Claims.ClaimsIdentity = TryCast(User.Identity, ClaimsIdentity)
            Dim canAmendDispensary As String = currentLoggedInUser.Claims.Where(Function(c) c.Type = "USERS").Select(Function(c) c.Value).FirstOrDefault()
            If canAmendDispensary <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            Dim targetUser = _dbTran.GetUserDetails(userId, False)
            If Not IsNothing(targetUser.UserDispensaries) Then
                ' Exactly the matching link becomes default. For links 3 and 5, Id 5 gives 3 False
                ' and 5 True. An Id the user lacks, such as 9, leaves the user with no default at
                ' all.
                For Each d In targetUser.UserDispensaries
                    If d.DispensaryID = dispensaryId Then
                        d.isDefault = True
                    Else
                        d.isDefault = False
                    End If
                Next
                _dbTran.SaveChanges()
                'Refresh dispensaries list
                ViewBag.noOfDispensaries = _dbTran.Dispensaries.Count
                Dim userDispensaries = targetUser.UserDispensaries.ToList()
                Return PartialView("UserDispensariesList", userDispensaries)
            Else
                ' A user with no dispensary collection gets 404, and nothing is saved.
                Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
            End If
        End Using
    End Function

    Function AddWardsToUser(userId As String, wardIds As String, defaultWardId As Integer) As ActionResult
        Using _dbTran As New ApplicationDbContext
            'Check user has USERS claim as ADMIN
            Dim currentLoggedInUser As System.Security.Claims.ClaimsIdentity = TryCast(User.Identity, ClaimsIdentity)
            Dim canAmendWard As String = currentLoggedInUser.Claims.Where(Function(c) c.Type = "USERS").Select(Function(c) c.Value).FirstOrDefault()
            If canAmendWard <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            Dim targetUser = _dbTran.GetUserDetails(userId, False)
            ' wardIds is comma-separated and each part goes through CInt, so "3,7" adds two links.
            ' A part that is not a number throws before SaveChanges, so none of the list is
            ' stored.
            For Each i In Split(wardIds, ",")
                If IsNothing(targetUser.UserWards) Then
                    'This is the user's first ward
                    targetUser.UserWards = New List(Of UserWard)
                End If
                Dim newUserWard As New UserWard With {.PTSUserId = userId, .WardID = CInt(i)}
                'If this is in the list of wards wanting to be added, but it should be the default ..
                If defaultWardId = CInt(i) Then
                    ' Only the ward equal to defaultWardId is flagged. With "3,7" and default 7,
                    ' ward 3 is added False and ward 7 True.
                    newUserWard.IsDefault = True
                Else
                    newUserWard.IsDefault = False
                End If
                'add it to list here so it gets added
                targetUser.UserWards.Add(newUserWard)
            Next
            'if we're saying we're going to pick a default ward not adding to the user,
            'go through again to ensure all other wards we're adding are not set as default
            For Each ward In targetUser.UserWards
                ' This pass also covers links the user already had, so any earlier default is
                ' cleared unless its ward is defaultWardId. If defaultWardId is not among the
                ' wards being added, an existing link with that Id keeps its flag as it was. If
                ' there is no such link, the user ends with no default.
                If ward.WardID <> defaultWardId Then
                    ward.IsDefault = False
                End If
            Next
            'Save it all
            _dbTran.SaveChanges()
            'Refresh wards list
            targetUser = _dbTran.GetUserDetails(userId, False)
            ' The count of all wards goes to the view, just as the dispensary actions pass the
            ' dispensary count.
            ViewBag.noOfWards = _dbTran.Wards.Count
            Dim userwards = targetUser.UserWards.ToList()
            Return PartialView("UserWardsList", userwards)
        End Using
    End Function

    Function RemoveWardFromUser(wardId As Integer, userId As String) As ActionResult
        Using _dbTran As New ApplicationDbContext
            'Check user has USERS claim as ADMIN
            Dim currentLoggedInUser As System.Security.Claims.ClaimsIdentity = TryCast(User.Identity, ClaimsIdentity)
            Dim canAmendWard As String = currentLoggedInUser.Claims.Where(Function(c) c.Type = "USERS").Select(Function(c) c.Value).FirstOrDefault()
            If canAmendWard <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            Dim targetUser = _dbTran.GetUserDetails(userId, False)
            ' A user with no ward collection is treated like a missing link, so both cases give
            ' 404.
            Dim removedWard = If(IsNothing(targetUser.UserWards), Nothing, targetUser.UserWards.Find(Function(d) d.WardID = wardId))
            If IsNothing(removedWard) Then
                Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
            End If
            _dbTran.Entry(removedWard).State = EntityState.Deleted
            _dbTran.SaveChanges()
            'Refresh wards list
            ViewBag.noOfWards = _dbTran.Wards.Count
            Dim userwards = targetUser.UserWards.ToList()
            Return PartialView("UserWardsList", userwards)
        End Using
    End Function

    Function DefaultWardForUser(wardId As Integer, userId As String) As ActionResult
        Using _dbTran As New ApplicationDbContext
            'Check user has USERS claim as ADMIN
            Dim currentLoggedInUser As System.Security.Claims.ClaimsIdentity = TryCast(User.Identity, ClaimsIdentity)
            Dim canAmendWard As String = currentLoggedInUser.Claims.Where(Function(c) c.Type = "USERS").Select(Function(c) c.Value).FirstOrDefault()
            If canAmendWard <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            Dim targetUser = _dbTran.GetUserDetails(userId, False)
            If Not IsNothing(targetUser.UserWards) Then
                ' This follows the same single-default rule as for dispensaries. An Id not among
                ' the user's wards clears every default.
                For Each w In targetUser.UserWards
                    If w.WardID = wardId Then
                        w.IsDefault = True
                    Else
                        w.IsDefault = False
                    End If
                Next
                _dbTran.SaveChanges()
                'Refresh wards list
                ViewBag.noOfWards = _dbTran.Wards.Count
                Dim userwards = targetUser.UserWards.ToList()
                Return PartialView("UserWardsList", userwards)
            Else
                ' A user with no ward collection gets 404, and nothing is saved.
                Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
            End If
        End Using
    End Function
End Class
End Namespace
