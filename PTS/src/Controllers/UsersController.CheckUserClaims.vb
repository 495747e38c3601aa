' Brings a user's stored claims up to a fixed set of claim types by inserting a default value for
' each type the user lacks. The private UsersController method loads the user and its claims
' through the application's database context. It returns early when the claim count already
' reaches a threshold. Otherwise it walks the claim types in a fixed order and adds an
' IdentityUserClaim only where no claim of that type exists. Existing claims are never altered or
' removed, so once every type is present a repeat call adds nothing. All additions are written by
' a single SaveChanges call at the end, on the same context that loaded the user.
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Linq
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports System.Security.Principal
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports System.Security.Cryptography
Imports PagedList
Imports System.Runtime.Caching
Imports System.DirectoryServices.AccountManagement
Imports PTS.Constants
Imports PTS.Models
Imports PTS.Modules
Imports PTS.Tasks
Imports System.Web.Mvc
Imports Microsoft.AspNet.SignalR
Imports PTS.Hubs
Imports System.Net.Mime.MediaTypeNames
Imports System.Web.Script.Serialization
Imports PTSModels
Imports Rotativa
Imports System.Windows.Forms
Imports System.Web.Services
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.Data.SqlClient

Namespace Controllers
    Partial Public Class UsersController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' id serves both to load the user and as the UserId of every claim created here, so it
        ''' must be the key of an existing user. If the loaded user were Nothing, reading Claims at
        ''' the count check would throw outside the Try. That exception would reach the caller with
        ''' nothing saved.
        ''' </summary>
        Private Sub checkUserClaims(ByVal id As String)
            ' The load, the additions and the save all share this one context. The early Exit Sub
            ' still leaves through End Using, so the context is disposed on that path too.
            Using db As New PTSModels.ApplicationDbContext
                ' The additions below go into this entity's Claims collection, and SaveChanges on
                ' db, the context that returned it, is what writes them.
                Dim user As PTSModels.PTSUser = db.GetUserDetails(id, False)
                ' 67 equals the number of distinct claim types checked below, so a user holding
                ' one claim of each is skipped with no lookups and no database write. The test
                ' counts claims, not types: 67 claims that include duplicates or other types also
                ' skip the fill, even if a listed type is absent. A user with 66 claims, for
                ' example, goes through every check and receives whichever types are missing. A
                ' claim type added below reaches users already at the threshold only if this
                ' number is raised with it.
                If user.Claims.Count >= 67 Then
                    ' Leaving here skips SaveChanges, so nothing is written for users at or above
                    ' the threshold.
                    Exit Sub
                End If
                ' Each block repeats one pattern. It takes a fresh ToList snapshot of the claims,
                ' looks for the first claim whose ClaimType matches the name, and adds a default
                ' only when Find returns Nothing. Because the snapshot is rebuilt for every check,
                ' it already includes claims added earlier in the same call. Only the type is
                ' compared, never the value, so a claim the user already has keeps its current
                ' value whatever the default here.
                Try
                    ' The = comparison is an exact string match on ClaimType under the default
                    ' binary comparison. A stored type that differs in case or spacing is
                    ' therefore not found, and a second claim for this type would be added beside
                    ' it.
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "BOOKIN"))) Then
                        ' Each new claim carries UserId explicitly as well as being added through
                        ' the user's collection. Defaults vary by type, with "False", "True",
                        ' "NONE", "0" and "VIEW" all used below. Code that reads a claim must
                        ' therefore parse the value for that specific type rather than assume one
                        ' format.
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "BOOKIN", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "RECORDACTIVITY"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "RECORDACTIVITY", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "EDITPRESCRIPTIONS"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "EDITPRESCRIPTIONS", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "DISPENSARYSTAFF"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "DISPENSARYSTAFF", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "MOVETODISCHARGE"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "MOVETODISCHARGE", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CANCEL"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CANCEL", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "SUSPEND"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "SUSPEND", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "PASSWORD"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "PASSWORD", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "REPORT"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "REPORT", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "APPSETTINGS"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "APPSETTINGS", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CREATENOTES"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CREATENOTES", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "COLLECT"))) Then
                        ' Unlike the types above, which are filled with "False" when missing,
                        ' COLLECT and DELIVER are filled with "True".
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "COLLECT", .ClaimValue = "True", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "DELIVER"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "DELIVER", .ClaimValue = "True", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "ACTIVITIES"))) Then
                        ' From ACTIVITIES through REGIMENS the default is the word "NONE" rather
                        ' than a True/False string. Values of these types therefore cannot be
                        ' parsed as booleans.
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "ACTIVITIES", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "BAGS"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "BAGS", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "DISPENSARIES"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "DISPENSARIES", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "DRUGS"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "DRUGS", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "USERS"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "USERS", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "JOBROLES"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "JOBROLES", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "NOTES"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "NOTES", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "TYPES"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "TYPES", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "WARDS"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "WARDS", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "WARDGROUPS"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "WARDGROUPS", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "PRINTERS"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "PRINTERS", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "MISC"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "MISC", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "BARCODESHEETS"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "BARCODESHEETS", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "SCREENMESSAGES"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "SCREENMESSAGES", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "REGIMENS"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "REGIMENS", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "DELETENOTE"))) Then
                        ' DELETENOTE defaults to the string "0" rather than "False" or "NONE", and
                        ' SETRESPONSIBLE below does the same. Readers of these two types get a
                        ' numeric-looking string.
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "DELETENOTE", .ClaimValue = "0", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "ERROR"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "ERROR", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "PRINTLABEL"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "PRINTLABEL", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "EDITVIEWS"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "EDITVIEWS", .ClaimValue = "False", .UserId = id})
                    End If
                    ' BAG and the earlier BAGS are separate types because the match is exact. BAG
                    ' defaults to "False" while BAGS defaults to "NONE", so their values are not
                    ' interchangeable.
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "BAG"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "BAG", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "ENDOFDAY"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "ENDOFDAY", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "SETRESPONSIBLE"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "SETRESPONSIBLE", .ClaimValue = "0", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "SHOWCOMPLETEDCOUNT"))) Then
                        ' The SHOW types default unevenly. SHOWCOMPLETEDCOUNT and
                        ' SHOWAVGWAITLASTHOUR are filled with "True", and the other SHOW types
                        ' with "False".
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "SHOWCOMPLETEDCOUNT", .ClaimValue = "True", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "SHOWAVGWAITTODAY"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "SHOWAVGWAITTODAY", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "SHOWAVGWAITLASTHOUR"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "SHOWAVGWAITLASTHOUR", .ClaimValue = "True", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "SHOWACTIVITYRADAR"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "SHOWACTIVITYRADAR", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "SHOWRESPONSIBLE"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "SHOWRESPONSIBLE", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "SUPPORTCONTACT"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "SUPPORTCONTACT", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "ACTIVITYREPORTS"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "ACTIVITYREPORTS", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "REGIMENS"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "REGIMENS", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "BOOKINTARGET"))) Then
                        ' BOOKINTARGET and BOOKINUSER default to "True", while BOOKIN near the top
                        ' defaults to "False". The three are distinct types, each checked on its
                        ' own.
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "BOOKINTARGET", .ClaimValue = "True", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "BOOKINUSER"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "BOOKINUSER", .ClaimValue = "True", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "WARDSTOCKLIST"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "WARDSTOCKLIST", .ClaimValue = "NONE", .UserId = id})
                    End If
                    ' WARDSTOCKLIST and the CD types from here on default to "NONE", with one
                    ' exception: CDREPORTS defaults to "False". ISGENERIC, placed among them, also
                    ' defaults to "False".
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDRECEIVEWARDSTOCK"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDRECEIVEWARDSTOCK", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDRECEIVEPATIENTSTOCK"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDRECEIVEPATIENTSTOCK", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDAMENDWARDSTOCK"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDAMENDWARDSTOCK", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDAMENDPATIENTSTOCK"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDAMENDPATIENTSTOCK", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDBALANCE"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDBALANCE", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDREMOVEWARDSTOCK"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDREMOVEWARDSTOCK", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDREMOVEPATIENTSTOCK"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDREMOVEPATIENTSTOCK", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDADMINISTERWARDSTOCK"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDADMINISTERWARDSTOCK", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDADMINISTERPATIENTSTOCK"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDADMINISTERPATIENTSTOCK", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDDESTROYWARDSTOCK"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDDESTROYWARDSTOCK", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDDESTROYPATIENTSTOCK"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDDESTROYPATIENTSTOCK", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDKEYHANDOVER"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDKEYHANDOVER", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDCREATEUSER"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDCREATEUSER", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "ISGENERIC"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "ISGENERIC", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDRECEIVESUPPLIERSTOCK"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDRECEIVESUPPLIERSTOCK", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDRECEIVEFROMWARD"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDRECEIVEFROMWARD", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDREASONSFORAMENDMENT"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDREASONSFORAMENDMENT", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDREPORTS"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDREPORTS", .ClaimValue = "False", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "CDRECEIVEPATIENTSTOCKFROMWARD"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "CDRECEIVEPATIENTSTOCKFROMWARD", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "COSTCENTRES"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "COSTCENTRES", .ClaimValue = "NONE", .UserId = id})
                    End If
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "USERVIEWS"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "USERVIEWS", .ClaimValue = "NONE", .UserId = id})
                    End If
                    ' ATTACHMENTS is the last type checked and the only one whose default is
                    ' "VIEW". An exception anywhere earlier in the Try leaves this type and every
                    ' type after the failing step unadded.
                    If IsNothing((user.Claims.ToList.Find(Function(a) a.ClaimType = "ATTACHMENTS"))) Then
                        user.Claims.Add(New IdentityUserClaim With {.ClaimType = "ATTACHMENTS", .ClaimValue = "VIEW", .UserId = id})
                    End If
                Catch ex As Exception
                End Try
                ' SaveChanges sits after the Try, so it runs even when the Catch swallowed an
                ' exception. Claims added before the failing step are written, and those after it
                ' are not. A later call fills in the rest, provided the claim count is still below
                ' 67. Exceptions thrown by SaveChanges itself are not caught here and reach the
                ' caller.
                db.SaveChanges()
            End Using
        End Sub


    End Class

End Namespace
