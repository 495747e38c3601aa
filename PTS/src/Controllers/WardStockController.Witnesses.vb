Imports PTSModels
Imports PTS.My.Resources
Imports PTS.Constants
Imports PTS.Helpers.WardStock
Imports System.Web
Imports System.Web.Mvc
Imports System.Net
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports System.Linq.Expressions
Imports PTSPatientLookup
Imports PagedList
Imports System.Web.Routing
Imports System.Security.Principal
Imports Aspose.Pdf.Drawing
Imports System.Data.SqlClient
Imports Newtonsoft


Namespace Controllers
    Partial Public Class WardStockController
        Inherits System.Web.Mvc.Controller


        ''' <summary>
        ''' Checks that a user, and a witness where one is needed, may perform the action named by
        ''' Permission. It returns JSON with success and message. Checks run in a fixed order and
        ''' the first failure's message is returned: drug, user, user password, user expiry, user
        ''' claim, then the witness or self-witness rules. Permission is also the claim type read
        ''' for both people, so its value (INSTIGATE, WITNESS, BOTH or SELF) decides what each may
        ''' do.
        ''' </summary>
        <HttpPost()> _
        Function checkUserAndWitness(DrugId As String, Permission As String, userId As String, userPassword As String, witnessId As String, witnessPassword As String) As JsonResult
            Using db = New ApplicationDbContext()

                Dim userDetails As PTSUser
                Dim witness As PTSUser


                userDetails = db.GetUserDetails(userId, False)
                witness = db.GetUserDetails(witnessId, False)

                Dim userManager = HttpContext.GetOwinContext().GetUserManager(Of ApplicationUserManager)()
                ' SELF means bot or self
                Dim user_permissions As String() = {"INSTIGATE", "BOTH", "SELF"}
                Dim witness_permissions As String() = {"WITNESS", "BOTH", "SELF"}
                Dim Drug As PTSModels.Drug

                Drug = db.GetDrug(DrugId)
                ' PWDEXPIRY is a number of days, and 0 or less turns the expiry checks off.
                Dim PasswordExpiry As Integer = db.GetAppSetting("PWDEXPIRY")

                Try

                    ' A missing drug fails only for drug actions. Key handover and user creation
                    ' pass an empty DrugId and go on.
                    If IsNothing(Drug) AndAlso (Permission <> "CDKEYHANDOVER" And Permission <> "CDCREATEUSER") Then
                        Return (Json(New With {.success = False, .message = "Unknown Drug."}, JsonRequestBehavior.AllowGet))
                    End If

                    If IsNothing(userDetails) Then
                        Return (Json(New With {.success = False, .message = "Unknown User."}, JsonRequestBehavior.AllowGet))
                    End If

                    ' the signed-in user creating a CD user is already authenticated by their session
                    Dim isSignedInCreator As Boolean = Permission = "CDCREATEUSER" AndAlso User IsNot Nothing _
                        AndAlso Not String.IsNullOrEmpty(User.Identity.GetUserId()) AndAlso userDetails.Id = User.Identity.GetUserId()

                    ' The user's password is checked against the stored hash unless they are the
                    ' signed-in creator. This is why the CreateCDUser post can pass an empty user
                    ' password.
                    If Not isSignedInCreator AndAlso userManager.PasswordHasher.VerifyHashedPassword(userDetails.PasswordHash, userPassword) <> PasswordVerificationResult.Success Then ' then User not authenticated
                        Return (Json(New With {.success = False, .message = "User not authenticated."}, JsonRequestBehavior.AllowGet))
                    End If

                    ' Expiry applies only to accounts with LockoutEnabled, and not to the
                    ' signed-in creator. For example, with PWDEXPIRY 90 and a password set 100
                    ' days ago, the expiry date is 10 days in the past and the check fails.
                    If PasswordExpiry > 0 And Not isSignedInCreator And userDetails.LockoutEnabled _
                        AndAlso DateAdd(DateInterval.Day, PasswordExpiry, userDetails.PasswordDate) < DateTime.Now Then
                        Return (Json(New With {.success = False, .message = "Users password expired."}, JsonRequestBehavior.AllowGet))
                    End If
                    ' A missing claim gives a value not in the list, so the user is refused unless
                    ' they hold INSTIGATE, BOTH or SELF for Permission.
                    If Not user_permissions.Contains(db.GetUserClaimValue(userDetails, Permission)) Then
                        Return (Json(New With {.success = False, .message = "User does not have permission To perform the requested action."}, JsonRequestBehavior.AllowGet))
                    End If
                    ' With no witness there are three cases. A known drug that needs no witness
                    ' hits the empty branch and falls through to the final success. A SELF claim
                    ' succeeds at once. Anything else fails. For CDKEYHANDOVER and CDCREATEUSER,
                    ' Drug is Nothing, so they need a real witness or a SELF claim.
                    If IsNothing(witness) Then
                        If Not IsNothing(Drug) AndAlso Drug.RequiresWitness = False Then
                        ElseIf db.GetUserClaimValue(userDetails, Permission) = "SELF" Then
                            'ok to self witness
                            Return (Json(New With {.success = True, .message = "User can self witness!"}, JsonRequestBehavior.AllowGet))
                        Else
                            Return (Json(New With {.success = False, .message = "Unknown Witness."}, JsonRequestBehavior.AllowGet))
                        End If
                    Else
                        ' The witness gets the same password check with no signed-in exemption.
                        ' This holds even when the witness is the current user.
                        If userManager.PasswordHasher.VerifyHashedPassword(witness.PasswordHash, witnessPassword) <> PasswordVerificationResult.Success Then ' then Witness not authenticated
                            Return (Json(New With {.success = False, .message = "Witness not authenticated."}, JsonRequestBehavior.AllowGet))
                        End If
                        ' Witness expiry follows the same PWDEXPIRY and LockoutEnabled rule as the
                        ' user.
                        If PasswordExpiry > 0 AndAlso witness.LockoutEnabled _
                            AndAlso DateAdd(DateInterval.Day, PasswordExpiry, witness.PasswordDate) < DateTime.Now Then
                            Return (Json(New With {.success = False, .message = "Witness password expired."}, JsonRequestBehavior.AllowGet))
                        End If
                        ' The witness needs WITNESS, BOTH or SELF under the same claim type as the
                        ' user.
                        If Not witness_permissions.Contains(db.GetUserClaimValue(witness, Permission)) Then
                            Return (Json(New With {.success = False, .message = "Witness does not have permission To perform the requested action."}, JsonRequestBehavior.AllowGet))
                        End If
                        ' One account can fill both roles only with a SELF claim. Otherwise
                        ' instigator and witness must be different users.
                        If userDetails.Id = witness.Id AndAlso db.GetUserClaimValue(witness, Permission) <> "SELF" Then
                            Return (Json(New With {.success = False, .message = "User cannot witness themselves."}, JsonRequestBehavior.AllowGet))
                        End If
                    End If
                    Return (Json(New With {.success = True, .message = "User & Witness checked OK!"}, JsonRequestBehavior.AllowGet))

                Catch ex As Exception
                    ' The exception text is returned to the client as the failure message. This
                    ' also applies when logging itself fails.
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                        Return (Json(New With {.success = False, .message = ex.Message}, JsonRequestBehavior.AllowGet))
                    Catch ex2 As Exception
                        Return (Json(New With {.success = False, .message = ex2.Message}, JsonRequestBehavior.AllowGet))
                    End Try

                End Try

            End Using

        End Function
        ''' <summary>
        ''' Records a key handover between a giver and a recipient, optionally with balance checks
        ''' first. Each listed ward stock item is saved as a Balance transaction through
        ''' SaveTransaction, with the giver as instigator and the recipient as witness. The handover
        ''' entry is added only after checkUserAndWitness passes for CDKEYHANDOVER. Messages from
        ''' all steps are joined with ", ", and success is False if any step failed.
        ''' </summary>
        <HttpPost()> _
        Public Function CDKeyHandoverRegister(giverID As String, giverPassword As String, recipientID As String, recipientPassword As String,
                                              Optional CDKeyHandoverRegisterEntry As CDKeyHandoverEntry = Nothing,
                                              Optional BalanceCheckWardStockItemIDs As Integer() = Nothing) As JsonResult
            ' BalanceCheckWardStockItemIDs NEEDS to be and array of WardStockItemsIDs
            Using db = New ApplicationDbContext()
                Try
                    Dim message As New List(Of String)
                    Dim ErrorCount As Integer = 0
                    Dim SuccessCount As Integer = 0
                    Dim TotalCount As Integer = 0
                    Dim result As JsonResult
                    ' The first id is converted to Boolean, so a first element of 0 skips every
                    ' balance check.
                    If Not IsNothing(BalanceCheckWardStockItemIDs) AndAlso BalanceCheckWardStockItemIDs(0) Then
                        TotalCount = BalanceCheckWardStockItemIDs.Length
                        For Each wsid As Integer In BalanceCheckWardStockItemIDs
                            Dim Drug = db.GetWardStockItem(wsid).DrugID
                            ' No dose counts, patient or prescription are set. Only the item,
                            ' type, time and the two people are given.
                            Dim Transaction As PTSModels.WardStockTransaction = New PTSModels.WardStockTransaction With {
                                .InstigatorID = giverID,
                                .NoOfPatientDoses = Nothing,
                                .NoOfStockDoses = Nothing,
                                .NoOfTTODoses = Nothing,
                                .PatientID = "",
                                .PatientName = "",
                                .PrescriptionID = Nothing,
                                .ReasonNotes = "",
                                .WardStockItemID = wsid,
                                .TransactionDate = DateTime.Now,
                                .TransactionType = WardStockTransaction.TypeOfTransaction.Balance,
                                .WitnessID = recipientID
                            }

                            ' Each item is saved on its own. A failed item is counted and its
                            ' message kept, while the remaining items still run.
                            result = SaveTransaction(Transaction, giverPassword, recipientPassword)
                            ' this will take care of any CheckBalance logic
                            If result.Data.success = True Then
                                SuccessCount += 1
                            Else
                                ErrorCount += 1
                                message.Add(result.Data.message)
                            End If
                        Next
                        ' For example, 5 items with 1 failure add "4 / 5 ..." after that item's
                        ' failure message.
                        message.Add(SuccessCount.ToString & " / " & TotalCount.ToString & " " & DisplayResources.Drugs & " successfully balance checked.")
                    End If
                    If Not IsNothing(CDKeyHandoverRegisterEntry) Then
                        ' The handover time is set on the server, replacing any date the client
                        ' sent.
                        CDKeyHandoverRegisterEntry.HandoverDate = DateTime.Now
                        ' The empty DrugId is accepted because checkUserAndWitness skips the drug
                        ' check for CDKEYHANDOVER.
                        result = checkUserAndWitness("", "CDKEYHANDOVER", giverID, giverPassword, recipientID, recipientPassword)
                        If result.Data.success = True Then
                            db.CDKeyHandoverEntries.Add(CDKeyHandoverRegisterEntry)
                            db.SaveChanges()
                            message.Add("Key Handover recorded successfully.")
                        Else
                            ErrorCount += 1
                            message.Add(result.Data.message)
                        End If
                    End If
                    ' One failure anywhere makes success False, even if the other steps were
                    ' saved. With neither a balance list nor an entry, the result is success with
                    ' an empty message.
                    Return (Json(New With {.success = IIf(ErrorCount > 0, False, True), .message = String.Join(", ", message)}, JsonRequestBehavior.AllowGet))

                Catch ex As Exception
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Return (Json(New With {.success = False, .message = ex.Message}, JsonRequestBehavior.AllowGet))
                End Try

            End Using

        End Function

        ''' <summary>
        ''' Shows the form for creating a user on the given ward. CDLICKEY must be true (otherwise
        ''' 400) and the signed-in user's CDCREATEUSER claim must be INSTIGATE, BOTH or SELF
        ''' (otherwise 401). The new user's job role comes from the CDNEWROLE setting, and the
        ''' procedure link from CDSOPURL.
        ''' </summary>
        <HttpGet()> _
        Function CreateCDUser(ByVal WardId As Integer) As ActionResult
            Using db = New ApplicationDbContext()
                Try
                    If Not CBool(db.GetAppSetting("CDLICKEY")) Then
                        Return (New HttpStatusCodeResult(HttpStatusCode.BadRequest))
                    End If
                    Dim currentUser As PTSUser = db.GetUserDetails(User.Identity.GetUserId(), False)
                    If {"INSTIGATE", "BOTH", "SELF"}.Contains(db.GetUserClaimValue(currentUser, "CDCREATEUSER")) Then
                        Dim CDUser As CDCreateUserViewModel = New CDCreateUserViewModel
                        CDUser.CDCreateUserViewModelID = ""
                        CDUser.EMail = ""
                        CDUser.JobRoleID = db.GetAppSetting("CDNEWROLE")
                        CDUser.Name = ""
                        CDUser.Password = ""
                        CDUser.WardID = WardId
                        CDUser.WitnessID = ""
                        CDUser.WitnessName = ""
                        CDUser.WitnessPassword = ""
                        CDUser.CDSOPURL = db.GetAppSetting("CDSOPURL")
                        ' JobRole and Ward are loaded only so the form can display them.
                        CDUser.JobRole = db.GetJobRole(CDUser.JobRoleID, False)
                        CDUser.Ward = db.GetWard(WardId, False)
                        Return (PartialView("CreateCDUser", CDUser))
                    End If
                    Return (New HttpStatusCodeResult(HttpStatusCode.Unauthorized))
                Catch ex As Exception
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Return (New HttpStatusCodeResult(HttpStatusCode.InternalServerError))
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Handles the posted form. The signed-in user acts as instigator, and the named witness
        ''' must pass checkUserAndWitness for CDCREATEUSER. After that, the user name and email must
        ''' be unused before the account is built. Success returns JSON, while every failure
        ''' re-renders the form with a model error, so the client must handle both.
        ''' </summary>
        <HttpPost()> _
        Function CreateCDUser(ByVal CDUser As CDCreateUserViewModel) As ActionResult
            Using db = New ApplicationDbContext()

                Try
                    If Not CBool(db.GetAppSetting("CDLICKEY")) Then
                        ModelState.AddModelError("LicenceError", "Invalid Licence")
                        Return (PartialView("CreateCDUser", CDUser)) ' re-show the view - just in case
                    End If
                    ' Reloaded on each post so the re-rendered form can show the role and ward.
                    CDUser.JobRole = db.GetJobRole(CDUser.JobRoleID, False)
                    CDUser.Ward = db.GetWard(CDUser.WardID, False)
                    If ModelState.IsValid Then
                        Dim currentUser As PTSUser = db.GetUserDetails(User.Identity.GetUserId(), False)
                        ' The empty user password works only because checkUserAndWitness skips it
                        ' when the user is the signed-in creator.
                        Dim checkResult As JsonResult = checkUserAndWitness("", "CDCREATEUSER", currentUser.Id, "", CDUser.WitnessID, CDUser.WitnessPassword)
                        If checkResult.Data.success = True Then
                            ' The user name is checked before the email, and the first clash found
                            ' is the only error shown.
                            If (From u In db.Users Where u.UserName = CDUser.CDCreateUserViewModelID).Any() Then
                                ModelState.AddModelError("CDCreateUserViewModelID", DisplayResources.EPrescribingID & " Is being used by another user. Please amend And try again.")
                                Return (PartialView("CreateCDUser", CDUser))
                            ElseIf (From u In db.Users Where u.Email = CDUser.EMail).Any Then
                                ModelState.AddModelError("EMail", DisplayResources.EMail & " Is being used by another user. Please amend And try again.")
                                Return (PartialView("CreateCDUser", CDUser))
                            Else
                                Dim usersCtrl = New UsersController()
                                Dim errors As String = ""
                                ' The role again comes from CDNEWROLE rather than the posted
                                ' JobRoleID, so the form cannot choose a different role.
                                If CreateCDUser(CDUser, db.GetAppSetting("CDNEWROLE"), errors) Then
                                    Return (Json(New With {.success = True, .message = "Successfully Created " & CDUser.Name & "'s Account"}, JsonRequestBehavior.AllowGet))
                                Else
                                    ' Identity errors that mention "Password" are shown against
                                    ' the password field. All other errors are shown as a system
                                    ' error.
                                    If errors.Contains("Password") Then
                                        ModelState.AddModelError("Password", errors)
                                    Else
                                        ModelState.AddModelError("SystemError", errors)
                                    End If
                                    Return (PartialView("CreateCDUser", CDUser))
                                End If
                            End If
                        Else
                            ' Witness failures go to the witness password field. User failures
                            ' such as "User not authenticated." go to a general validation error.
                            If checkResult.Data.message.contains("Witness") Then
                                ModelState.AddModelError("WitnessPassword", checkResult.Data.message)
                            Else
                                ModelState.AddModelError("ValidationError", checkResult.Data.message)
                            End If
                            Return (PartialView("CreateCDUser", CDUser))
                        End If
                    Else
                        Return (PartialView("CreateCDUser", CDUser))
                    End If
                Catch ex As Exception
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    ModelState.AddModelError("SystemError", ex.Message)
                    Return (PartialView("CreateCDUser", CDUser)) ' re-show the view - just in case

                End Try
            End Using

        End Function


    End Class
End Namespace
