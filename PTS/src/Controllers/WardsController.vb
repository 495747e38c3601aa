Imports System.Data.Entity
Imports System.Net
Imports System.Security.Claims
Imports System.Web
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports PTSModels

Namespace Controllers
    ''' <summary>
    ''' Serves the ward administration screens. Most actions return a partial view of one ward list
    ''' (dispensaries, bags, users, ward groups, drugs) or a small JSON result. Every action that
    ''' changes data first checks that the caller's "WARDS" claim equals "ADMIN". Each action opens
    ''' its own ApplicationDbContext, which is disposed when the action ends. After SaveChanges,
    ''' most actions re-read the ward with GetWard so the partial view shows the stored state.
    ''' </summary>
    Public Class WardsController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' Returns the default view with no model.
        ''' </summary>
        Function Index() As ActionResult
            Return View()
        End Function

        ''' <summary>
        ''' Searches wards for the signed-in user by passing the identity's user id and the query to
        ''' SearchWardsForUser. AllowGet lets the result be read from a GET request. VB treats
        ''' Nothing as equal to "", so a missing q behaves like an empty one and skips the search.
        ''' </summary>
        Function WardsSearch(ByVal q As String) As JsonResult
            Using db As New ApplicationDbContext
                If q <> "" Then
                    Dim won = db.SearchWardsForUser(User.Identity.GetUserId(), q)
                    Return Json(won, JsonRequestBehavior.AllowGet)
                End If
                ' MVC turns a Nothing action result into an empty response, so an empty or missing
                ' query returns no body.
                Return Nothing
            End Using
        End Function


        ''' <summary>
        ''' GET handler for the ward edit dialog. A missing id gives 400 and an unknown id gives
        ''' 404. Otherwise it renders the Edit partial with the ward's related lists and the two
        ''' ViewBag values the view reads.
        ''' </summary>
        Function Edit(ByVal id As Integer?) As ActionResult
            If IsNothing(id) Then
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            Else
                Using db As New ApplicationDbContext

                    Dim theWard As Ward = db.GetWard(id, True)

                    If IsNothing(theWard) Then
                        Return HttpNotFound()
                    End If

                    ' Walks backwards so RemoveAt never shifts an index that has not been visited
                    ' yet. For example, with three links where index 1 is a template user,
                    ' removing 1 leaves index 0 to be checked next. No SaveChanges follows, so
                    ' template users are only hidden from the rendered model and are not unlinked
                    ' in the store.
                    For ux = theWard.UserWards.Count - 1 To 0 Step -1
                        If theWard.UserWards(ux).PTSUser.IsTemplate = True Then
                            theWard.UserWards.RemoveAt(ux)
                        End If
                    Next

                    'Can only delete Ward if no prescriptions originated at that Ward
                    If db.Prescriptions.Where(Function(d) (d.OriginatingWardId = id) OrElse (d.CurrentWardId = id)).Count > 0 Then
                        ' Prescriptions whose current ward is this one also block deletion, not
                        ' only those that originated here. The view reads canDelete to decide
                        ' whether to offer deletion.
                        ViewBag.canDelete = False
                    Else
                        ViewBag.canDelete = True
                    End If
                    ' Passes the stored value of the "CDLICKEY" app setting to the view unchanged.
                    ViewBag.UsingCDRegister = db.GetAppSetting("CDLICKEY")

                    Return PartialView(theWard)

                End Using
            End If
        End Function

        ''' <summary>
        ''' Saves the edit dialog. The request needs an anti-forgery token and the ADMIN claim. A
        ''' valid model is written and answered with {success: true}. An invalid model re-renders
        ''' the Edit partial, so the dialog can show the validation messages.
        ''' </summary>
        <HttpPost()>
        <ValidateAntiForgeryToken()>
        Public Function Edit(ByVal ward As Ward) As ActionResult

            Using db As New ApplicationDbContext
                ' If no "WARDS" claim exists, FirstOrDefault yields Nothing, and VB evaluates
                ' Nothing <> "ADMIN" as True, so the caller gets 403. The same check opens every
                ' data-changing action below.
                Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                If ModelState.IsValid Then
                    ' Setting the state to Modified attaches the posted ward and marks every
                    ' mapped scalar property as changed. Each column is therefore written from the
                    ' bound values, so the form must post each field it means to keep.
                    db.Entry(ward).State = EntityState.Modified
                    db.SaveChanges()
                    Return Json(New With {.success = True}, JsonRequestBehavior.AllowGet)
                End If

                ' Recomputed because this path re-renders the view. The rule is the same as in the
                ' GET handler: any prescription that originated at, or currently sits at, the ward
                ' blocks deletion.
                If db.Prescriptions.Where(Function(d) ((d.OriginatingWardId = ward.WardID) OrElse (d.CurrentWardId = ward.WardID))).Count > 0 Then
                    ViewBag.canDelete = False
                Else
                    ViewBag.canDelete = True
                End If
                ' The posted ward carries only the form fields. Its collections are copied from a
                ' fresh load so the re-rendered partial can list users, groups, bags and
                ' dispensaries.
                Dim d3 = db.GetWard(ward.WardID, True)
                ward.UserWards = d3.UserWards
                ward.WardGroups = d3.WardGroups
                ward.Bags = d3.Bags
                ward.Dispensaries = d3.Dispensaries
                d3 = Nothing
                ViewBag.UsingCDRegister = db.GetAppSetting("CDLICKEY")

                Return PartialView(ward)

            End Using
        End Function


        ''' <summary>
        ''' Creates a ward from the add dialog. The steps are: save the ward, link the
        ''' comma-separated dispensaries, optionally create a user cloned from a template, then
        ''' return the Edit partial for the new ward. DefaultDispensaryID -1 matches no dispensary,
        ''' so no link is flagged as the automated default.
        ''' </summary>
        <HttpPost()>
        <ValidateAntiForgeryToken()>
        Function Create(ByVal DispensaryIds As String, Optional WardName As String = "", Optional CreateUser As Boolean = False, Optional UsersPassword As String = "", Optional UsersTemplate As String = "", Optional DefaultDispensaryID As Integer = -1) As ActionResult
            Using db As New ApplicationDbContext
                Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                ' An empty WardName falls back to the two display resources joined by a space.
                ' Otherwise the given name is used as the description.
                Dim Desc = IIf(WardName = "", My.Resources.DisplayResources._New & " " & My.Resources.DisplayResources.Ward, WardName)

                Dim newWard As New Ward With {
                    .Description = Desc,
                    .IsOpen = True,
                    .UsingCDKeyHandovers = False
                }

                Try
                    ' SaveChanges is called here, before the links are built, so newWard.WardID
                    ' holds the stored key when it is copied into each WardDispensary and into the
                    ' user's UserWard.
                    db.Wards.Add(newWard)
                    db.SaveChanges()
                    newWard.Dispensaries = New List(Of WardDispensary)

                    ' Split yields one entry per comma, so "3,7" gives "3" and "7". An empty or
                    ' non-numeric entry makes CType throw. The Catch below then returns 400, while
                    ' the ward saved above stays in the store.
                    For Each d As String In Split(DispensaryIds, ",")
                        Dim dsp As Integer = CType(d, Integer)
                        Dim did = db.GetDispensary(dsp)
                        ' Ids with no matching dispensary are skipped. Only the link whose id
                        ' equals DefaultDispensaryID gets isAutomatedDefault = True.
                        If Not IsNothing(did) Then newWard.Dispensaries.Add(New WardDispensary With {.Dispensary = did, .DispensaryID = did.DispensaryID, .WardID = newWard.WardID, .isAutomatedDefault = IIf(did.DispensaryID = DefaultDispensaryID, True, False)})
                        did = Nothing
                    Next

                    db.SaveChanges()

                    'Add Templated place-holder user 
                    If CreateUser Then
                        ' The template is picked by its user Id, taken from UsersTemplate.
                        Dim t = (From tx In db.GetTemplateUsers Where tx.Id = UsersTemplate).FirstOrDefault


                        Dim Hasher As New Microsoft.AspNet.Identity.PasswordHasher
                        Dim UserManager = HttpContext.GetOwinContext().GetUserManager(Of ApplicationUserManager)()


                        Dim nextUser = db.GetNextUserId
                        ' The new user's name is the ward description, a space, then the
                        ' template's name. For example, WardName "Ward 5" and template name
                        ' "Nurse" give "Ward 5 Nurse". The password is hashed here and is also
                        ' passed in plain form to UserManager.Create below.
                        Dim newUser As New PTSUser With {
                            .Name = Desc & " " & t.Name,
                            .AccessFailedCount = 0,
                            .DefaultBookinPrinter = Nothing,
                            .DefaultBookinPrescriptionType = Nothing,
                            .DefaultBookinWard = Nothing,
                            .Email = "newuser" & nextUser & "@email.com",
                            .EmailConfirmed = False,
                            .LockoutEnabled = True,
                            .PhoneNumber = "",
                            .PhoneNumberConfirmed = False,
                            .ProfRegNo = "",
                            .ReceiveDispensaryNotifications = False,
                            .TwoFactorEnabled = False,
                            .UserName = db.GetNextUserId(),
                            .PasswordHash = Hasher.HashPassword(UsersPassword),
                            .JobRoleID = t.TemplateUsedOnCreation,
                            .IsTemplate = False,
                            .TemplateUsedOnCreation = t.TemplateUsedOnCreation,
                            .PTSActiveDirectoryToJobRoleMapID = 0
                        }

                        'Add default ward
                        newUser.UserWards = New List(Of UserWard)
                        ' Links the new user to the new ward and marks it as the user's default
                        ' ward.
                        Dim uw As New UserWard With {
                            .WardID = newWard.WardID,
                            .IsDefault = True,
                            .PTSUserId = newUser.Id
                        }
                        newUser.UserWards.Add(uw)

                        ' Copies each claim of the template onto the new user, so the user gets
                        ' the template's permissions.
                        For Each tc As Microsoft.AspNet.Identity.EntityFramework.IdentityUserClaim In t.Claims
                            newUser.Claims.Add(New Microsoft.AspNet.Identity.EntityFramework.IdentityUserClaim With {.ClaimType = tc.ClaimType, .ClaimValue = tc.ClaimValue, .UserId = newUser.Id})
                        Next

                        ' Copies the template's homepage tab views, keeping their order (TabIndex)
                        ' and default flag.
                        For Each U As UserView In t.UserViews
                            Dim nUV As New UserView With {
                                .IsDefault = U.IsDefault,
                                .PTSUserID = newUser.Id,
                                .TabIndex = U.TabIndex,
                                .HomepageTabID = U.HomepageTabID
                            }
                            newUser.UserViews.Add(nUV)
                        Next


                        'Add the user
                        With db
                            ' On success the user is re-read through db, and a password-history
                            ' row is added holding the stored hash and password date. On failure
                            ' the identity errors are joined with "; " (errors "A" and "B" become
                            ' "A; B") and returned with 400. The ward and its links saved above
                            ' remain in the store.
                            Dim U2 = UserManager.Create(newUser, UsersPassword)
                            If U2.Succeeded Then
                                newUser = .GetUserDetails(newUser.Id, False)
                                If Not IsNothing(newUser) Then
                                    newUser.PasswordHistory.Add(New PTSUserPassword With {
                                        .HashedPassword = newUser.PasswordHash,
                                        .PasswordDate = newUser.PasswordDate,
                                        .PTSUserID = newUser.Id
                                        })
                                    db.SaveChanges()
                                End If
                            Else
                                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest, String.Join("; ", U2.Errors))
                            End If
                        End With
                    End If

                    ' Reloads the ward with its related lists so the Edit partial shows the links
                    ' and the user just created.
                    newWard = db.GetWard(newWard.WardID, True)
                Catch ex As Exception
                    ' Logging sits in its own Try, so a failure inside Elmah cannot replace the
                    ' 400 response.
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch exe As Exception

                    End Try
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End Try
                ' A ward created just now can have no prescriptions, so deletion is offered
                ' straight away.
                ViewBag.canDelete = True

                ' The view is named explicitly because the action is Create but the dialog to show
                ' is Edit.
                Return PartialView("Edit", newWard)
            End Using
        End Function


        ''' <summary>
        ''' Routed as "Delete" through ActionName and accepts only POST. Any failure is returned as
        ''' {success: false, error: message} instead of an HTTP error. This includes a store refusal
        ''' and an unknown id, because DbSet.Remove throws on Nothing.
        ''' </summary>
        <HttpPost()>
        <ActionName("Delete")>
        Function DeleteConfirmed(ByVal id As Integer) As ActionResult
            Using db As New ApplicationDbContext
                Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If
                Try
                    db.Wards.Remove(db.GetWard(id, True))
                    db.SaveChanges()
                    Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch exe As Exception

                    End Try
                    Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Links comma-separated dispensaries to an existing ward and returns the refreshed
        ''' DispensariesList partial. Unknown ids are skipped, and a non-numeric id ends in 500 with
        ''' nothing saved. No check skips a dispensary that is already linked.
        ''' </summary>
        Function AddDispensariesToWard(ByVal wardId As Integer, ByVal dispensaryIds As String, Optional defaultDispensaryId As Integer = -1) As ActionResult

            Using db As New ApplicationDbContext

                Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim theWard As Ward = db.GetWard(wardId, False)

                Try
                    For Each d As String In Split(dispensaryIds, ",")
                        Dim dsp As Integer = CType(d, Integer)
                        Dim did = db.GetDispensary(dsp)
                        If Not IsNothing(did) Then theWard.Dispensaries.Add(New WardDispensary With {.Dispensary = did, .DispensaryID = did.DispensaryID, .isAutomatedDefault = IIf(did.DispensaryID = defaultDispensaryId, True, False), .WardID = wardId})
                        did = Nothing
                    Next
                    ' When a default is given, every link to a different dispensary loses its
                    ' default flag. For example, links to 3 (default) and 4 plus new 7 with
                    ' default 7 leave only 7 flagged. A link to the default that already existed
                    ' is not set to True here.
                    If defaultDispensaryId <> -1 Then
                        For Each d In theWard.Dispensaries
                            If d.DispensaryID <> defaultDispensaryId Then d.isAutomatedDefault = False
                        Next
                    End If

                    db.SaveChanges()
                    theWard = db.GetWard(wardId, False)

                    ViewBag.wardId = wardId
                    Return PartialView("DispensariesList", theWard.Dispensaries.ToList)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch ex2 As Exception

                    End Try
                    Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                End Try

            End Using
        End Function

        ''' <summary>
        ''' Deletes one ward–dispensary link row, not the dispensary itself. A pair that does not
        ''' exist gives 400 and a store failure gives 500. Otherwise the refreshed list is returned.
        ''' Note that this partial receives ViewBag.WardID, while the other list actions set
        ''' ViewBag.wardId.
        ''' </summary>
        Function RemoveDispensaryFromWard(ByVal wardId As Integer, ByVal dispensaryId As Integer) As ActionResult

            Using db As New ApplicationDbContext
                Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Try
                    Dim xWard As WardDispensary = db.WardDispensaries.Where(Function(d) d.WardID = wardId And d.DispensaryID = dispensaryId).FirstOrDefault
                    If Not IsNothing(xWard) Then
                        db.Entry(xWard).State = EntityState.Deleted
                        db.SaveChanges()
                    Else
                        Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                    End If
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch ex2 As Exception

                    End Try
                    Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                End Try

                Dim theWard As Ward = db.GetWard(wardId, False)

                ViewBag.WardID = wardId
                Return PartialView("DispensariesList", theWard.Dispensaries.ToList)
            End Using
        End Function


        ''' <summary>
        ''' Makes exactly the chosen link the automated default and clears the flag on all the
        ''' others. For example, with links 3, 4 and 7 and dispensaryId 4, only 4 ends up True. An
        ''' id the ward does not link clears every flag. An unknown ward gives 404.
        ''' </summary>
        Function DefaultDispensaryForWard(ByVal wardId As Integer, ByVal dispensaryId As Integer) As ActionResult
            Using db As New ApplicationDbContext
                Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Try
                    Dim theWard As Ward = db.GetWard(wardId, False)
                    If Not IsNothing(theWard) Then
                        If Not IsNothing(theWard.Dispensaries) Then
                            For Each d In theWard.Dispensaries
                                If d.DispensaryID = dispensaryId Then
                                    d.isAutomatedDefault = True
                                Else
                                    d.isAutomatedDefault = False
                                End If
                            Next
                            db.SaveChanges()
                            theWard = db.GetWard(wardId, False)
                            ViewBag.wardId = wardId
                            Return PartialView("DispensariesList", theWard.Dispensaries.ToList)
                        Else
                            Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
                        End If
                    Else
                        Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
                    End If
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch ex2 As Exception

                    End Try
                    Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Supplies the picker of dispensaries from getRemainingDispensariesForWard. If the ward
        ''' has a link flagged as the automated default, that dispensary is also passed as a
        ''' SelectListItem whose value is the id converted to a string.
        ''' </summary>
        Function GetDispensariesChooser(ByVal wardId As Integer) As PartialViewResult
            Using db As New ApplicationDbContext
                Dim rList As IEnumerable(Of Dispensary) = db.getRemainingDispensariesForWard(wardId)
                Dim theWard = db.GetWard(wardId, False)
                If Not IsNothing(theWard) Then
                    Dim def = theWard.Dispensaries.Where(Function(d) d.isAutomatedDefault = True).FirstOrDefault
                    If Not IsNothing(def) Then
                        ViewBag.defaultDispensary = New SelectListItem With {.Text = def.Dispensary.Description, .Value = def.DispensaryID}
                    End If
                End If
                Return PartialView("ChooseDispensariesList", rList)
            End Using
        End Function


        ''' <summary>
        ''' Adds the bag entities themselves to ward.Bags instead of building a link row. On any
        ''' exception, including a non-numeric id, the error is logged and Nothing is returned,
        ''' which MVC sends as an empty response.
        ''' </summary>
        Function AddBagsToWard(ByVal wardId As Integer, ByVal bagIds As String) As ActionResult
            Using db As New ApplicationDbContext
                Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim theWard As Ward = db.GetWard(wardId, False)

                Try
                    For Each d As String In Split(bagIds, ",")
                        Dim dsp As Integer = CType(d, Integer)
                        Dim did = db.GetBag(dsp)
                        If Not IsNothing(did) Then theWard.Bags.Add(did)
                        did = Nothing
                    Next
                    db.SaveChanges()
                    theWard = db.GetWard(wardId, False)

                    ViewBag.wardId = wardId
                    Return PartialView("BagsList", theWard.Bags.ToList)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch ex2 As Exception

                    End Try
                    Return Nothing
                End Try
            End Using
        End Function

        ''' <summary>
        ''' List.Find returns Nothing for a bag the ward lacks, and List.Remove(Nothing) returns
        ''' False. An unknown bagId therefore changes nothing and the unchanged list is rendered.
        ''' Save failures give 500 without being logged.
        ''' </summary>
        Function RemoveBagFromWard(ByVal wardId As Integer, ByVal bagId As Integer) As ActionResult
            Using db As New ApplicationDbContext
                Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If


                Dim theWard = db.GetWard(wardId, False)
                If Not IsNothing(theWard) Then
                    Try
                        theWard.Bags.Remove(theWard.Bags.Find(Function(a) a.BagID = bagId))
                        db.SaveChanges()
                    Catch ex As Exception
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    End Try
                Else
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If

                theWard = db.GetWard(wardId, False)

                ViewBag.wardId = wardId
                Return PartialView("BagsList", theWard.Bags.ToList)
            End Using
        End Function

        ''' <summary>
        ''' Supplies the picker of bags from getRemainingBagsForWard and passes the ward id for the
        ''' view.
        ''' </summary>
        Function GetBagsChooser(ByVal wardId As Integer) As PartialViewResult
            Using db As New ApplicationDbContext
                Dim rList As IEnumerable(Of Bag) = db.getRemainingBagsForWard(wardId)
                ViewBag.wardId = wardId
                Return PartialView("ChooseBagsList", rList)
            End Using
        End Function


        ''' <summary>
        ''' User ids are strings and are passed to GetUserDetails without conversion. Unknown users
        ''' are skipped. With isDefault set, each existing ward link of the user is first
        ''' un-defaulted, so the new link is the user's only default. For example, a user defaulting
        ''' to ward 2 and added to ward 9 ends up defaulting to 9.
        ''' </summary>
        Function AddUsersToWard(ByVal wardId As Integer, ByVal userIds As String, ByVal isDefault As Boolean) As ActionResult

            Using db As New ApplicationDbContext
                Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim theWard As Ward = db.GetWard(wardId, False)

                Try
                    For Each d As String In Split(userIds, ",")
                        Dim userId As String = d
                        Dim uid = db.GetUserDetails(userId, False)
                        Dim uw As UserWard = Nothing
                        If Not IsNothing(uid) Then
                            If isDefault Then
                                For Each dx In uid.UserWards
                                    dx.IsDefault = False
                                Next


                            End If
                            uw = New UserWard With {.PTSUserId = uid.Id, .IsDefault = isDefault, .WardID = wardId}
                            theWard.UserWards.Add(uw)

                        End If
                        uid = Nothing
                        uw = Nothing
                    Next
                    db.SaveChanges()
                    theWard = db.GetWard(wardId, False)

                    ViewBag.wardId = wardId
                    Return PartialView("UserWardsList", theWard.UserWards.ToList)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch ex2 As Exception

                    End Try
                    Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                End Try
            End Using
        End Function


        ''' <summary>
        ''' The link is looked up among this ward's own UserWards by its id, so a link id from
        ''' another ward gives 400. The linked user must also still resolve through GetUserDetails.
        ''' Only the link row is deleted; the user remains.
        ''' </summary>
        Function RemoveUserFromWard(ByVal wardId As Integer, ByVal userWardId As Integer) As ActionResult
            Using db As New ApplicationDbContext
                Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim theWard = db.GetWard(wardId, False)

                Dim uward As UserWard = theWard.UserWards.Find(Function(a) a.UserWardID = userWardId)
                If Not IsNothing(uward) AndAlso Not IsNothing(db.GetUserDetails(uward.PTSUserId, False)) Then
                    Try
                        db.Entry(uward).State = EntityState.Deleted
                        db.SaveChanges()
                    Catch ex As Exception
                        Try
                            Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                        Catch exe As Exception

                        End Try
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    End Try
                Else
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If

                theWard = db.GetWard(wardId, False)

                ViewBag.wardId = wardId
                Return PartialView("UserWardsList", theWard.UserWards.ToList)
            End Using
        End Function


        ''' <summary>
        ''' Adds the ward-group entities to ward.WardGroups. Unlike AddWardGroupsToWards, nothing
        ''' here skips a group that is already linked. On any exception the error is logged and an
        ''' empty response is returned.
        ''' </summary>
        Function AddWardGroupsToWard(ByVal wardId As Integer, ByVal wardGroupIds As String) As ActionResult
            Using db As New ApplicationDbContext
                Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If


                Dim theWard As Ward = db.GetWard(wardId, False)
                Try
                    For Each d As String In Split(wardGroupIds, ",")
                        Dim dsp As Integer = CType(d, Integer)
                        Dim did = db.GetWardGroup(dsp)
                        If Not IsNothing(did) Then theWard.WardGroups.Add(did)
                        did = Nothing
                    Next
                    db.SaveChanges()
                    theWard = db.GetWard(wardId, False)

                    ViewBag.wardId = wardId
                    Return PartialView("WardGroupsList", theWard.WardGroups.ToList)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch ex2 As Exception

                    End Try
                    Return Nothing
                End Try
            End Using
        End Function


        ''' <summary>
        ''' Bulk form for several wards at once. Unknown ward ids and unknown group ids are skipped,
        ''' and so is a group already on the ward. One SaveChanges at the end writes every ward's
        ''' additions together. Errors, including a non-numeric group id, come back as {success:
        ''' false, error}.
        ''' </summary>
        Function AddWardGroupsToWards(ByVal wardIds As Integer(), ByVal wardGroupIds As String) As ActionResult
            Try


                Using db As New ApplicationDbContext
                    Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                    If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                        Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                    End If
                    For Each wid As Integer In wardIds
                        Dim theWard As Ward = db.GetWard(wid, False)
                        If Not IsNothing(theWard) Then
                            'add the wardgroups
                            For Each wg As String In Split(wardGroupIds, ",")
                                Dim nwgID As Integer = CInt(wg)
                                Dim nwg = db.GetWardGroup(nwgID)
                                If Not IsNothing(nwg) Then
                                    If IsNothing(theWard.WardGroups.Find(Function(a) a.WardGroupID = nwg.WardGroupID)) Then
                                        theWard.WardGroups.Add(nwg)
                                    End If
                                End If
                                nwg = Nothing
                            Next
                        End If
                        theWard = Nothing
                    Next
                    db.SaveChanges()
                End Using
                Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Catch ex2 As Exception

                End Try
                Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
            End Try
        End Function

        ''' <summary>
        ''' Bulk dispensary linking for several wards. Dispensaries a ward already links are
        ''' skipped. Each new link is flagged only when its id equals automatedDispensaryId, and
        ''' then every other link of that ward is cleared. For example, links 3 (default) and 4 plus
        ''' new 5 with automated id 5 leave only 5 flagged. A ward that receives no new link keeps
        ''' its flags.
        ''' </summary>
        Function AddDispensariesToWards(ByVal wardIds As Integer(), ByVal dispensaryIds As String, ByVal automatedDispensaryId As Integer) As ActionResult
            Try


                Using db As New ApplicationDbContext
                    Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                    If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                        Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                    End If
                    For Each wid As Integer In wardIds

                        Dim theWard As Ward = db.GetWard(wid, False)
                        If Not IsNothing(theWard) Then
                            For Each d As String In Split(dispensaryIds, ",")
                                Dim dspID As Integer = CInt(d)
                                Dim dsp = db.GetDispensary(dspID)
                                If Not IsNothing(dsp) Then
                                    If IsNothing(theWard.Dispensaries.Find(Function(a) a.DispensaryID = dsp.DispensaryID)) Then
                                        theWard.Dispensaries.Add(New WardDispensary With {.Dispensary = dsp, .Ward = theWard, .DispensaryID = dsp.DispensaryID, .WardID = theWard.WardID, .isAutomatedDefault = IIf(dsp.DispensaryID = automatedDispensaryId, True, False)})
                                        For Each dd In theWard.Dispensaries
                                            If dd.DispensaryID <> automatedDispensaryId Then dd.isAutomatedDefault = False
                                        Next
                                    End If
                                End If
                                dsp = Nothing
                            Next

                        End If
                        theWard = Nothing

                    Next
                    db.SaveChanges()
                End Using
                Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Catch ex2 As Exception

                End Try
                Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
            End Try
        End Function


        ''' <summary>
        ''' An unknown group id removes nothing, because List.Remove(Nothing) returns False, and the
        ''' list is rendered unchanged. An unknown ward gives 400. A failing save gives 500 without
        ''' logging. Failures while reloading are logged and answered with an empty response.
        ''' </summary>
        Function RemoveWardGroupFromWard(ByVal wardId As Integer, ByVal wardGroupId As Integer) As ActionResult
            Using db As New ApplicationDbContext
                Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If


                Dim theWard = db.GetWard(wardId, False)
                Try
                    If Not IsNothing(theWard) Then
                        Try
                            theWard.WardGroups.Remove(theWard.WardGroups.Find(Function(a) a.WardGroupID = wardGroupId))
                            db.SaveChanges()
                        Catch ex As Exception
                            Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                        End Try
                    Else
                        Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                    End If

                    theWard = db.GetWard(wardId, False)

                    ViewBag.wardId = wardId
                    Return PartialView("WardGroupsList", theWard.WardGroups.ToList)
                Catch ex2 As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex2)
                    Catch exe As Exception

                    End Try
                    Return Nothing
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Supplies the picker of users from getRemainingUsersForWard and passes the ward id for
        ''' the view.
        ''' </summary>
        Function GetUsersChooser(ByVal wardId As Integer) As PartialViewResult
            Using db As New ApplicationDbContext

                Dim rList As IEnumerable(Of PTSUser) = db.getRemainingUsersForWard(wardId)
                ViewBag.wardId = wardId
                Return PartialView("ChooseUsersList", rList)
            End Using
        End Function

        ''' <summary>
        ''' Renders the ChoosePassword partial with the current user's dispensaries as the model.
        ''' The template users are passed in ViewBag.templateList.
        ''' </summary>
        Function GetPasswordChooser() As PartialViewResult
            Using db As New ApplicationDbContext
                Dim ListofUsers As List(Of PTSUser) = db.GetTemplateUsers()

                ' Keeps template users having a "DISPENSARYSTAFF" claim whose value is the string
                ' "False". The second From joins users to claims, so a template holding two such
                ' claims would appear twice.
                Dim templates As List(Of PTSUser) = (From t As PTSUser In ListofUsers
                                                     From c As Microsoft.AspNet.Identity.EntityFramework.IdentityUserClaim In t.Claims
                                                     Where c.ClaimType = "DISPENSARYSTAFF" And c.ClaimValue = "False"
                                                     Select t).ToList
                Dim rList As IEnumerable(Of Dispensary) = db.GetDispensaryListForUser(User.Identity.GetUserId)

                ViewBag.templateList = templates
                Return PartialView("ChoosePassword", rList)
            End Using
        End Function

        Function GetWardGroupsChooser(ByVal wardId As Integer) As PartialViewResult
            Using db As New ApplicationDbContext
                Dim rList As IEnumerable(Of WardGroup) = db.getRemainingWardGroupsForWard(wardId)
                Return PartialView("ChooseWardGroupsList", rList)
            End Using
        End Function


        ''' <summary>
        ''' Supplies the drug picker from getRemainingDrugsForWard. The userId parameter is not
        ''' read.
        ''' </summary>
        Function GetWardDrugsChooser(ByVal wardId As Integer, ByVal userId As String) As PartialViewResult
            Using db As New ApplicationDbContext
                Dim rList As IEnumerable(Of Drug) = db.getRemainingDrugsForWard(wardId)
                Return PartialView("ChooseWardDrugsList", rList)
            End Using
        End Function

        ''' <summary>
        ''' Supplies the list of wards as id–name pairs from getWardsWithDrugs, used to choose a
        ''' ward whose drugs can be copied.
        ''' </summary>
        Function GetWardsWithDrugsChooser(ByVal wardId As Integer, ByVal userId As String) As PartialViewResult
            Using db As New ApplicationDbContext
                Dim rList As List(Of KeyValuePair(Of Integer, String))
                rList = db.getWardsWithDrugs(wardId)

                Return PartialView("ChooseWardsWithDrugsList", rList)
            End Using
        End Function

        ''' <summary>
        ''' Appends a copy of each source WardDrug to the target, keeping DrugID and Stock. Drugs
        ''' the target already has are not skipped, so copying twice repeats rows. Either ward
        ''' missing gives 404.
        ''' </summary>
        Function CopyWardDrugs(ByVal sourceWardId As Integer, ByVal targetWardId As Integer, ByVal userId As String) As ActionResult
            Using db As New ApplicationDbContext
                Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim src = db.GetWard(sourceWardId, True)
                Dim targ = db.GetWard(targetWardId, True)

                If Not IsNothing(src) AndAlso Not IsNothing(targ) Then
                    For Each d In src.Drugs
                        targ.Drugs.Add(New WardDrug With {.DrugID = d.DrugID, .WardID = targ.WardID, .Stock = d.Stock})
                    Next
                    db.SaveChanges()
                    ViewBag.wardId = targ.WardID
                    Return PartialView("DrugsList", targ.Drugs.ToList)
                Else
                    Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
                End If
            End Using
        End Function

        ''' <summary>
        ''' Deletes every WardDrug row of the ward in one RemoveRange, then renders the DrugsList
        ''' partial from the same ward object.
        ''' </summary>
        Function ClearWardDrugs(ByVal wardId As Integer) As ActionResult
            Using db As New ApplicationDbContext
                Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim src = db.GetWard(wardId, True)


                If Not IsNothing(src) Then
                    db.WardDrugs.RemoveRange(src.Drugs)
                    db.SaveChanges()
                    ViewBag.wardId = src.WardID
                    Return PartialView("DrugsList", src.Drugs.ToList)
                Else
                    Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
                End If
            End Using
        End Function


        ''' <summary>
        ''' Filters the ward's loaded drugs in memory. Upper-casing both sides makes the match
        ''' case-insensitive, so "para" matches "Paracetamol". An empty or missing search text
        ''' returns the whole list. No match, like an unknown ward, gives 404, and any exception is
        ''' logged and answered with 400.
        ''' </summary>
        Function FilterDrugsList(ByVal wardid As Integer, ByVal searchtext As String) As ActionResult
            Using db As New ApplicationDbContext
                Try
                    Dim src = db.GetWard(wardid, True)


                    If IsNothing(src) Then
                        Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
                    Else
                        Dim ds As List(Of WardDrug)
                        If searchtext <> "" Then
                            ds = (From d In src.Drugs Where d.Drug.Description.ToUpper.Contains(searchtext.ToUpper)).ToList
                        Else
                            ds = src.Drugs
                        End If

                        If ds.Count = 0 Then
                            Return New HttpStatusCodeResult(HttpStatusCode.NotFound)
                        Else
                            Return PartialView("DrugsList", ds)
                        End If
                    End If
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch ex2 As Exception

                    End Try
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Each id is looked up in Drugs, and ids with no match are skipped. All added rows share
        ''' the same Stock flag and nothing skips a drug the ward already has. The list is rendered
        ''' from the in-memory ward after the save, not from a reload.
        ''' </summary>
        Function AddDrugsToWard(ByVal wardId As Integer, ByVal drugIds As String, ByVal stock As Boolean) As ActionResult
            Using db As New ApplicationDbContext
                Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If


                Dim theWard As Ward = db.GetWard(wardId, True)
                Try
                    For Each d As String In Split(drugIds, ",")
                        Dim rDrugID As String = d
                        Dim rd = db.Drugs.Where(Function(dr) dr.DrugID = rDrugID).FirstOrDefault
                        If Not IsNothing(rd) Then theWard.Drugs.Add(New WardDrug With {.WardID = theWard.WardID, .DrugID = rd.DrugID, .Stock = stock})
                        rd = Nothing
                    Next
                    db.SaveChanges()

                    ViewBag.WardID = wardId
                    Return PartialView("DrugsList", theWard.Drugs.ToList)
                Catch ex As Exception
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch ex2 As Exception

                    End Try
                    Return Nothing
                End Try
            End Using
        End Function


        ''' <summary>
        ''' Deletes one WardDrug row by its own id. The owning ward is loaded through the row's
        ''' WardID, so the caller needs only the row id to get the refreshed DrugsList back. An
        ''' unknown id gives 400 and a failing save gives 500.
        ''' </summary>
        Function RemoveDrugFromWard(ByVal wardDrugId As Integer) As ActionResult
            Using db As New ApplicationDbContext
                Dim claims = TryCast(User.Identity, ClaimsIdentity).Claims
                If claims.Where(Function(c) c.Type = "WARDS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If


                Dim wardDrug = db.WardDrugs.FirstOrDefault(Function(p) p.WardDrugID = wardDrugId)

                Dim theWard As Ward = Nothing
                If Not IsNothing(wardDrug) Then theWard = db.GetWard(wardDrug.WardID, True)

                If Not IsNothing(wardDrug) Then
                    Try
                        db.WardDrugs.Remove(wardDrug)
                        db.SaveChanges()
                    Catch ex As Exception
                        Try
                            Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                        Catch exe As Exception

                        End Try
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    End Try
                Else
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If


                Return PartialView("DrugsList", theWard.Drugs.ToList)

            End Using
        End Function




    End Class

End Namespace
