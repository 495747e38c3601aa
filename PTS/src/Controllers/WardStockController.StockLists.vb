Imports System.Data.Entity
Imports System.Net
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.AspNet.Identity.Owin
Imports PTSModels

Imports PagedList

Namespace Controllers

    Partial Public Class WardStockController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' Builds a new user from the template user for JobRoleId. It copies the template's claims
        ''' and homepage views, and gives the user either one default dispensary or one default
        ''' ward, chosen by the template's DISPENSARYSTAFF claim. It returns True once the account
        ''' and its first password history row are stored. Otherwise it returns False, with the
        ''' first Identity error in errormessage. The plain password is hashed here for PasswordHash
        ''' and is also handed to manager.Create, which applies its own password rules.
        ''' </summary>
        Private Function CreateCDUser(ByVal CDUser As CDCreateUserViewModel, ByVal JobRoleId As Integer, ByRef errormessage As String) As Boolean
            Using db As New ApplicationDbContext
                ' The first template user with a matching JobRoleID is the source for every claim
                ' and view copied below.
                Dim usrtemplate = (From u In db.GetTemplateUsers
                        Where u.JobRoleID = JobRoleId).FirstOrDefault

                Dim passwordhasher = New PasswordHasher
                Dim manager = HttpContext.GetOwinContext.GetUserManager(Of ApplicationUserManager)()
                Dim newusrid = db.GetNextUserId

                'create a user based on a template.
                Dim newuser = New PTSUser With {
                    .Name = CDUser.Name,
                    .AccessFailedCount = 0,
                    .DefaultBookinPrinter = Nothing,
                    .DefaultBookinPrescriptionType = Nothing,
                    .DefaultBookinWard = Nothing,
                    .Email = CDUser.EMail,
                    .EmailConfirmed = False,
                    .LockoutEnabled = True,
                    .PhoneNumber = "",
                    .PhoneNumberConfirmed = False,
                    .ProfRegNo = CDUser.ProfRegNo,
                    .ReceiveDispensaryNotifications = False,
                    .TwoFactorEnabled = False,
                    .UserName = CDUser.CDCreateUserViewModelID,
                    .PasswordHash = passwordhasher.HashPassword(CDUser.Password),
                    .JobRoleID = JobRoleId,
                    .IsTemplate = False,
                    .TemplateUsedOnCreation = JobRoleId,
                    .PTSActiveDirectoryToJobRoleMapID = 0
                   }

                ' Only the exact claim value "True" gives dispensary access. Any other value, or
                ' no DISPENSARYSTAFF claim at all, takes the ward branch.
                If (From c In usrtemplate.Claims
                        Where c.ClaimType = "DISPENSARYSTAFF"
                        Select c.ClaimValue).FirstOrDefault = "True" Then

                    'User has dispensary access.

                    Dim DispensaryID = (From w In db.GetWards
                                       Where w.WardID = CDUser.WardID
                                       From d In w.Dispensaries
                                       Select dispId = d.DispensaryID).FirstOrDefault
                    ' The dispensary is the first one linked to the form's ward. If that ward has
                    ' no dispensaries, FirstOrDefault gives the default value of the id type.
                    newuser.UserDispensaries = New List(Of UserDispensary)
                    ' isDefault and displayOnHomepage make this the user's default dispensary,
                    ' shown on the homepage.
                    Dim newdispensary = New UserDispensary With {
                        .DispensaryID = DispensaryID,
                        .isDefault = True,
                        .PTSUserId = newuser.Id,
                        .displayOnHomepage = True
                    }
                    newuser.UserDispensaries.Add(newdispensary)
                Else
                    'User has no dispensary access.
                    newuser.UserWards = New List(Of UserWard)

                    ' A user without dispensary access is tied to the ward chosen on the form, as
                    ' their default ward.
                    Dim newward = New UserWard With {
                        .WardID = CDUser.WardID,
                        .IsDefault = True,
                        .PTSUserId = newuser.Id
                    }
                    newuser.UserWards.Add(newward)

                End If

                ' Claims are copied value for value. The new user therefore gets exactly the
                ' template's permissions, including the claim values that checkUserAndWitness
                ' reads for controlled drug actions.
                For Each templateclaim In usrtemplate.Claims
                    newuser.Claims.Add(New IdentityUserClaim With {.ClaimType = templateclaim.ClaimType, .ClaimValue = templateclaim.ClaimValue, .UserId = newuser.Id})
                Next templateclaim

                ' Homepage views keep the template's tab order and default flag.
                For Each templateview In usrtemplate.UserViews
                    newuser.UserViews.Add(New UserView With {.IsDefault = templateview.IsDefault, .PTSUserID = newuser.Id, .TabIndex = templateview.TabIndex, .HomepageTabID = templateview.HomepageTabID})
                Next templateview

                ' A rejected password or user name makes Succeeded False. Its first error then
                ' goes back to the caller, which looks for the word "Password" in it.
                Dim result = manager.Create(newuser, CDUser.Password)
                If result.Succeeded Then
                    ' The user is reloaded through this context so the history row copies the hash
                    ' and password date as they were stored.
                    newuser = db.GetUserDetails(newuser.Id, False)
                    'need to add password history record.
                    newuser.PasswordHistory = New List(Of PTSUserPassword)
                    newuser.PasswordHistory.Add(New PTSUserPassword With {
                                                                            .HashedPassword = newuser.PasswordHash,
                                                                            .PasswordDate = newuser.PasswordDate,
                                                                            .PTSUserID = newuser.Id})

                    ' Only the password history is saved here, because manager.Create has already
                    ' stored the user.
                    db.SaveChanges()
                    Return True
                Else
                    ' Only the first error is reported, even when Identity returns several.
                    errormessage = result.Errors(0)
                    Return False
                End If

            End Using

        End Function

        ''' <summary>
        ''' Gives the partial view the date of the ward's most recent key handover. FirstOrDefault
        ''' returns the default value of the date type when the ward has no entries.
        ''' </summary>
        Public Function LastKeyHandover(ByVal wardid As Integer) As PartialViewResult

            Using db As New ApplicationDbContext

                Dim Handover = (From k In db.CDKeyHandoverEntries
                               Where k.WardID = wardid
                               Order By k.HandoverDate Descending
                               Select k.HandoverDate).FirstOrDefault

                Return PartialView(Handover)

            End Using

        End Function

        ''' <summary>
        ''' Merges the drugs the signed-in user may see across several locations. The same id list
        ''' is read as ward ids, or as dispensary ids when isDispensary is True.
        ''' </summary>
        Public Function DrugsSearch(ByVal q As String, Optional wardIDs As List(Of Integer) = Nothing, Optional isDispensary As Boolean = False) As JsonResult

            Using db As New ApplicationDbContext
                ' Check we have something in query string term
                If Not q = "" Then
                    Dim combinedResults As List(Of KeyValuePair(Of String, String)) = New List(Of KeyValuePair(Of String, String))

                    ' A missing wardIDs list is treated as empty, so the result is an empty JSON
                    ' array rather than Nothing.
                    For Each wardid In If(wardIDs, New List(Of Integer))
                        If isDispensary Then
                            ' With isDispensary set, the id fills the fifth argument and 0 fills
                            ' the sixth. The Else branch swaps them, and that swap picks which
                            ' kind of location is searched.
                            combinedResults.AddRange(db.SearchDrugsForUser(User.Identity.GetUserId, q, 1, True, wardid, 0, PTSModels.Drug.ControlledDrugCategory.All, 2).ToList())
                        Else
                            combinedResults.AddRange(db.SearchDrugsForUser(User.Identity.GetUserId, q, 1, True, 0, wardid, PTSModels.Drug.ControlledDrugCategory.All, 2).ToList())
                        End If
                    Next

                    ' KeyValuePair is compared by both key and value. Distinct therefore drops a
                    ' drug found in two locations only when its display text matches too.
                    Return Json(combinedResults.Distinct, JsonRequestBehavior.AllowGet)
                End If

                ' An empty query returns Nothing, so MVC sends an empty response instead of JSON.
                Return Nothing

            End Using

        End Function

        ''' <summary>
        ''' Runs a single database search for drugs that can be added to this ward's stock list. An
        ''' empty query returns Nothing.
        ''' </summary>
        Public Function AddWardStockDrugsSearch(ByVal q As String, wardID As Integer, Optional isDispensary As Boolean = False) As JsonResult

            Using db As New ApplicationDbContext
                ' Check we have something in query string term
                If Not q = "" Then
                    Dim combinedResults = db.AddWardStockDrugSearch(q, wardID, isDispensary)
                    Return Json(combinedResults, JsonRequestBehavior.AllowGet)
                End If

                Return Nothing

            End Using

        End Function

        ''' <summary>
        ''' Sets whether one ward stock item can be ordered. The licence check gives 400 and a
        ''' WARDSTOCKLIST claim other than ADMIN gives 401. Both checks run before the item is
        ''' touched.
        ''' </summary>
        <HttpPost>
        Public Function SetCanBeOrdered(WardStockItemId As Integer, CanBeOrdered As Boolean) As ActionResult
            Using db As New ApplicationDbContext


                Try
                    Dim currentUser = db.GetUserDetails(User.Identity.GetUserId, False)
                    ' A CDLICKEY value that CBool cannot convert throws, and the catch also turns
                    ' that into 400.
                    If Not CBool(db.GetAppSetting("CDLICKEY")) Then
                        Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                    End If

                    If db.GetUserClaimValue(currentUser, "WARDSTOCKLIST") <> "ADMIN" Then
                        Return New HttpStatusCodeResult(HttpStatusCode.Unauthorized)
                    End If

                    ' If the item cannot be loaded, the next line throws and the client again gets
                    ' 400.
                    Dim wsitm = db.GetWardStockItem(WardStockItemId)
                    wsitm.CanBeOrdered = CanBeOrdered
                    db.SaveChanges()

                    Return New HttpStatusCodeResult(HttpStatusCode.OK)
                Catch ex As Exception
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End Try

            End Using
        End Function

#Region "Load last x transactions"

        ''' <summary>
        ''' Renders the transactions for the homepage tab behind one of the signed-in user's saved
        ''' views. The tab's style, its filter description and the report settings go along in
        ''' ViewBag.
        ''' </summary>
        <Authorize>
        Public Function LoadTransactions(UserViewID As Integer) As ActionResult
            Try
                Using db As New ApplicationDbContext

                    ' The saved view supplies the HomepageTabID used for both the transaction
                    ' query and the tab settings.
                    Dim userview = db.GetUserView(User.Identity.GetUserId(), UserViewID)

                    Dim results = db.GetTransactionsForHomepageTab(userview.HomepageTabID, User.Identity.GetUserId)

                    Dim tab = db.GetHomepageTab(userview.HomepageTabID)
                    ViewBag.HomePageTab = tab
                    ViewBag.TabStyle = tab.TabStyle
                    ViewBag.ShowProgressBar = tab.ShowProgressBar

                    ViewBag.Filters = db.GetUserViewFilterDescription(UserViewID, User.Identity.GetUserId(), False)

                    ' get report locations
                    ViewBag.reportsURL = db.GetAppSetting("REPORTSURL")
                    ' The report URL, limit and version are passed to the view as raw setting
                    ' strings.
                    ViewBag.reportsMax = db.GetAppSetting("REPORTMAX")
                    ViewBag.reportsversion = db.GetAppSetting("REPORTSVER")


                    Return PartialView("TransactionSearchResultsList", results)
                End Using
            Catch ex As Exception
                ' A failure while logging is swallowed, so every error still ends as a 404.
                Try
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch ex2 As Exception
                End Try
                ' Any failure, including a missing view or tab, reaches the client as 404 rather
                ' than an error page.
                Return HttpNotFound()
            End Try
        End Function

#End Region


    End Class

End Namespace
