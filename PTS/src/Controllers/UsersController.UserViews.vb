Imports PagedList
Imports Newtonsoft.Json.Linq
Imports PTSModels
Imports System.Net
Imports System.Web.Mvc
Imports Newtonsoft.Json

Imports System.Data.Entity
Imports System.Drawing
Imports Aspose.Pdf
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.AspNet.Identity.EntityFramework

Imports System.Net.Mail
Imports System.Web.UI
Imports System.Security.Claims
Imports System.Web


Namespace Controllers
Partial Public Class UsersController
    Inherits System.Web.Mvc.Controller

#Region "User Views"
    '
    ' POST: /Users/RemoveUserViewFromUser
    Function RemoveUserViewFromUser(userId As String, userViewId As Integer) As ActionResult
        Using db As New ApplicationDbContext
            Dim userview As UserView = db.UserViews.Find(userViewId)

            ' The default view is never removed here. The request still succeeds, and the caller
            ' gets the list back unchanged, so at least one default survives.
            If userview.IsDefault = False Then
                db.UserViews.Remove(userview)
                db.SaveChanges()
            End If

            ' The user is reloaded after the save so that the returned partial no longer shows the
            ' deleted view.
            Dim user As PTSUser = db.GetUserDetails(userId, False)
            Return PartialView("UserViewList", user.UserViews)
        End Using
    End Function
    '
    ' POST: /Users/MakeUserViewDefault
    Function MakeUserViewDefault(userId As String, userViewIdToMakeDefault As Integer) As ActionResult
        Using db As New PTSModels.ApplicationDbContext

            ' The inner query takes the ID of the first view marked as default for this user. If
            ' there is none, FirstOrDefault gives 0, and the null check below has to allow for
            ' whatever GetUserView returns for that ID.
            Dim existingDefault As UserView = db.GetUserView(userId, db.UserViews.Where(Function(u) u.PTSUserID = userId And u.IsDefault = True).Select(Function(u) u.UserViewID).FirstOrDefault())
            Dim newDefault As UserView = db.GetUserView(userId, userViewIdToMakeDefault)
            If Not IsNothing(newDefault) Then
                newDefault.IsDefault = True
                db.Entry(newDefault).State = EntityState.Modified
            End If
            ' The reference comparison matters when the chosen view is already the default.
            ' Without it, the flag set just above would be cleared on the same object, leaving the
            ' user with no default at all.
            If Not IsNothing(existingDefault) AndAlso existingDefault IsNot newDefault Then
                existingDefault.IsDefault = False
                db.Entry(existingDefault).State = EntityState.Modified
            End If

            ' Setting the new default and clearing the old one are saved in a single call, so both
            ' changes commit together.
            db.SaveChanges()

            Dim user As PTSUser = db.GetUserDetails(userId, False)

            Return PartialView("UserViewList", user.UserViews)

        End Using
    End Function
    '
    ' POST: /Users/AddUserViewToUser
    Function AddUserViewToUser(userId As String, homepageTabId As Integer) As ActionResult
        Using db As New PTSModels.ApplicationDbContext
            Dim userviews As IEnumerable(Of UserView)
            Dim user As PTSUser = db.GetUserDetails(userId, False)
            Dim tab As HomepageTab = db.HomepageTabs.Where(Function(hpt) hpt.HomepageTabID = homepageTabId).FirstOrDefault
            ' TabIndex is numbered separately for each tab style. For example, if the user already
            ' has views of this style at 1, 2 and 4, the new view gets 5. If there are none of
            ' this style, it gets 1. Views of other styles do not affect the number.
            Dim newUserView As New UserView With {.PTSUserID = userId, .HomepageTabID = homepageTabId}
            ' Adjust order by tab style
            If user.UserViews.Where(Function(uv) uv.HomepageTab.TabStyle = tab.TabStyle).Count = 0 Then
                newUserView.TabIndex = 1
            Else
                newUserView.TabIndex = user.UserViews.Where(Function(uv) uv.HomepageTab.TabStyle = tab.TabStyle).Select(Function(uv) uv.TabIndex).Max + 1
            End If
            ' The first view a user ever gets becomes the default, so a user who starts with an
            ' empty list still ends up with one.
            If user.UserViews.Count() < 1 Then
                newUserView.IsDefault = True
            Else
                newUserView.IsDefault = False
            End If
            db.UserViews.Add(newUserView)
            db.SaveChanges()
            ' The user is reloaded after the save so the new view, with its HomepageTab, is
            ' included in the filter below.
            user = db.GetUserDetails(userId, False)
            ' remove home modules!
            userviews = user.UserViews.Where(Function(h)
                                                 ' The three temporary report tab styles are dropped,
                                                 ' and the list is sorted by HomepageTabID rather
                                                 ' than TabIndex. The other actions in this region
                                                 ' return user.UserViews without filtering or
                                                 ' sorting.
                                                 Return (h.HomepageTab.TabStyle <> HomepageTab.TabStyles.TempActivityReport And
                                                h.HomepageTab.TabStyle <> HomepageTab.TabStyles.TempCDReport And
                                                h.HomepageTab.TabStyle <> HomepageTab.TabStyles.TempReport)
                                             End Function).OrderBy(Function(h) h.HomepageTab.HomepageTabID).ToList()

            Return PartialView("UserViewList", userviews)
        End Using
    End Function

    '
    ' POST: /Users/ReOrderUserViews
    Function ReOrderUserViews(userviews As List(Of UserView), userid As String) As ActionResult
        ' Any exception becomes a bare 400 with no message.
        Try
            Using db As New PTSModels.ApplicationDbContext
                ' Only UserViewID and TabIndex are read from each posted item; every other posted
                ' field is ignored.
                For Each userview As UserView In userviews
                    ' Items for which GetUserView returns Nothing are skipped instead of failing
                    ' the whole request.
                    Dim uv As UserView = db.GetUserView(userid, userview.UserViewID)
                    If Not IsNothing(uv) Then
                        uv.TabIndex = userview.TabIndex
                        ' Each item is saved as it goes. If a later item fails, the earlier ones
                        ' stay reordered.
                        db.SaveChanges()
                    End If

                Next

                Return New HttpStatusCodeResult(HttpStatusCode.OK)
            End Using
        Catch ex As Exception
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End Try
    End Function
    ''' <summary>
    ''' Replaces the home page views of each listed user with copies of a template user's views. The
    ''' caller must hold a "USERS" claim whose first value is "ADMIN".
    ''' </summary>
    <HttpPost()>
    Function ResetHomepageTabs(ByVal userIds As String(), ByVal UserTemplate As Integer) As ActionResult
        Try
            Using db As New ApplicationDbContext

                ' The identity is read through HttpContext.Current, not the controller's User
                ' property. Both refer to the same request user.
                Dim currentuser As ClaimsIdentity = TryCast(System.Web.HttpContext.Current.User.Identity, ClaimsIdentity)
                If currentuser.Claims.Where(Function(c) c.Type = "USERS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                ' Template users are loaded once and reused for every user ID in the request.
                Dim allUserTemplates As List(Of PTSUser) = db.GetTemplateUsers()

                For Each userid In userIds
                    ' User IDs that resolve to no user, or to a user with no views collection, are
                    ' skipped without an error.
                    Dim ptsuser As PTSUser = db.GetUserDetails(userid, False)            ' authorization
                    If Not IsNothing(ptsuser) AndAlso Not IsNothing(ptsuser.UserViews) Then

                        ' Remove existing user views
                        For z As Integer = ptsuser.UserViews.Count - 1 To 0 Step -1
                            ' The loop runs from the last index down so the indexes still to be
                            ' visited stay valid if entries leave the collection as they are
                            ' deleted.
                            Dim userview As UserView = ptsuser.UserViews(z)

                            db.Entry(userview).State = EntityState.Deleted
                        Next
                        ' The old views are committed as deleted before any copies are added.
                        db.SaveChanges()

                        ' Add new user views
                        Dim sourceUser As PTSUser
                        ' A UserTemplate of 0 means each user gets the template with their own job
                        ' role; any other value is a job role ID applied to every listed user. For
                        ' example, 0 with a user whose JobRoleID is 3 picks the template with
                        ' JobRoleID 3.
                        If UserTemplate = 0 Then
                            sourceUser = allUserTemplates.Where(Function(u) u.JobRoleID = ptsuser.JobRoleID).FirstOrDefault
                        Else
                            sourceUser = allUserTemplates.Where(Function(u) u.JobRoleID = UserTemplate).FirstOrDefault
                        End If

                        ' If no template has the job role, sourceUser is Nothing and this loop
                        ' throws into the Catch below. By then this user's deletions are already
                        ' saved, and users earlier in the list are already reset.
                        For Each userview In sourceUser.UserViews
                            ' Only these four fields are copied; each new row gets its own
                            ' UserViewID when it is saved.
                            Dim newUserView As New UserView With {
                                .IsDefault = userview.IsDefault,
                                .PTSUserID = ptsuser.Id,
                                .TabIndex = userview.TabIndex,
                                .HomepageTabID = userview.HomepageTabID
                                }
                            ptsuser.UserViews.Add(newUserView)
                        Next
                        db.SaveChanges()
                    End If


                Next

            End Using

            Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
        Catch ex As Exception

            ' A failure to log is swallowed so the JSON error below is still returned.
            Try
                ' log the error
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            Catch innerex As Exception
                ' added in case we can't log for some reason
            End Try

            ' The client receives only the message of the exception that stopped processing. Users
            ' handled before it keep their changes.
            Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
        End Try


    End Function
    ''' <summary>
    ''' Works like ResetHomepageTabs, but replaces identity claims (permissions) instead of views,
    ''' with the same ADMIN check and the same template choice.
    ''' </summary>
    <HttpPost()>
    Function ResetPermissions(ByVal userIds As String(), ByVal UserTemplate As Integer) As ActionResult
        Try
            Using db As New ApplicationDbContext
                ' authorization

                Dim currentuser As ClaimsIdentity = TryCast(System.Web.HttpContext.Current.User.Identity, ClaimsIdentity)
                If currentuser.Claims.Where(Function(c) c.Type = "USERS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                ' fetch users that will serve as the starting point
                Dim allUserTemplates As List(Of PTSUser) = db.GetTemplateUsers()


                For Each userid In userIds
                    ' fetch target user
                    Dim ptsuser As PTSUser = db.GetUserDetails(userid, False)
                    ' authorization
                    If Not IsNothing(ptsuser) AndAlso Not IsNothing(ptsuser.Claims) Then
                        ' delete existing claims for target user
                        For z As Integer = ptsuser.Claims.Count - 1 To 0 Step -1
                            ' The loop walks backwards for the same reason as the view deletion
                            ' loop in ResetHomepageTabs.
                            Dim claim As IdentityUserClaim = ptsuser.Claims(z)
                            db.Entry(claim).State = EntityState.Deleted
                        Next
                        ' The old claims are committed as deleted before the template's claims are
                        ' added, so duplicate types cannot mix with the copies.
                        db.SaveChanges()
                        ' Add new permissions
                        ' the following code is apparently smart enough to traverse the database and
                        ' correctly render claim entities that we can assign to our target user
                        Dim sourceUser As PTSUser
                        ' A UserTemplate of 0 means the template with the user's own job role; any
                        ' other value is a job role ID used for every listed user.
                        If UserTemplate = 0 Then
                            sourceUser = allUserTemplates.Where(Function(u) u.JobRoleID = ptsuser.JobRoleID).FirstOrDefault
                        Else
                            sourceUser = allUserTemplates.Where(Function(u) u.JobRoleID = UserTemplate).FirstOrDefault
                        End If

                        ' A missing template makes sourceUser Nothing and throws here, after this
                        ' user's claims have already been removed and saved.
                        For Each claim In sourceUser.Claims
                            ' Only the claim type and value are copied; UserId is set to the
                            ' target user, so the new claims belong to that user rather than the
                            ' template.
                            ptsuser.Claims.Add(New IdentityUserClaim With {.ClaimType = claim.ClaimType, .ClaimValue = claim.ClaimValue, .UserId = ptsuser.Id})
                        Next
                        db.SaveChanges()
                    End If


                Next

            End Using

            Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
        Catch ex As Exception
            Try
                ' log the error
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            Catch innerex As Exception
                ' added in case we can't log for some reason
            End Try

            Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
        End Try
    End Function
    ''' <summary>
    ''' Passes the filter type, and the report type (None when omitted), to GetFilterList and
    ''' renders the result with the ChooseFilterList partial.
    ''' </summary>
    Function GetTabFilterChooser(ByVal filterType As filterListType, Optional ByVal reportType As ReportType = ReportType.None) As PartialViewResult
        Dim list = GetFilterList(filterType, reportType)
        Return PartialView("ChooseFilterList", list)
    End Function


#End Region
End Class
End Namespace
