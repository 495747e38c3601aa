Imports PagedList
Imports System.Data.Entity
Imports System.Collections.Generic
Imports System.Collections
Imports PTSModels
Imports System.Net
Imports System.Security.Claims
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports Elmah

Namespace Controllers
''' <summary>
''' Serves the screens that list, create, edit and delete activities, and the screens that manage
''' which job roles belong to each activity, returning partial views or JSON for the page to insert.
''' Every action opens its own ApplicationDbContext and disposes it when the action ends, so nothing
''' is shared between requests. The actions that change data first require the current user to hold
''' an ACTIVITIES claim whose value is ADMIN. Edit and Create render the same Edit partial, and
''' CanDeleteActivity sets whether that partial may offer deletion. AddJobRolesToActivity and
''' RemoveJobRolesFromActivity re-render the JobRolesList partial after each change, and
''' GetJobRolesChooser supplies the list to pick new roles from.
''' </summary>
Public Class ActivitiesController
    Inherits System.Web.Mvc.Controller

    ' GET: /Activities
    Function Index() As ActionResult
        Return View()
    End Function

    Public Function ActivitiesSearch(q As String) As JsonResult
        Using _db = New ApplicationDbContext
            ' An empty query skips the search, and the method then returns Nothing instead of a
            ' JSON result; the search is scoped to the signed-in user's ID.
            If q <> "" Then
                Dim activitiesList = _db.SearchActivitiesForUser(User.Identity.GetUserId, q)

                Return Json(activitiesList, JsonRequestBehavior.AllowGet)
            End If
        End Using
        Return Nothing
    End Function


    Function Edit(id? As Integer) As ActionResult
        ' A request with no id gets 400 before any database work; an id that matches no activity
        ' gets 404.
        If IsNothing(id) Then
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If
        Using _db = New ApplicationDbContext
            Dim Activity As Activity = _db.GetActivity(id)
            If IsNothing(Activity) Then
                Return HttpNotFound()
            End If
            ViewBag.CanDelete = CanDeleteActivity(id)
            Return PartialView(Activity)
        End Using
    End Function


    <System.Web.Mvc.HttpPost>
    <System.Web.Mvc.ValidateAntiForgeryToken>
    Function Edit(activity As Activity) As ActionResult
        Using _db = New ApplicationDbContext
            ' FirstOrDefault yields Nothing when the user has no ACTIVITIES claim; in VB, Nothing
            ' compared with "ADMIN" behaves as an empty string, so such users fail the check and
            ' are redirected.
            Dim isAdmin = (From c As System.Security.Claims.Claim In TryCast(User.Identity, ClaimsIdentity).Claims
                           Where c.Type = "ACTIVITIES").Select(Function(c) c.Value).FirstOrDefault()

            'Check permission
            If isAdmin <> "ADMIN" Then
                Return RedirectToAction("Index", "Activities")
            End If


            If ModelState.IsValid Then
                ' Marking the posted entity Modified attaches it and makes SaveChanges update
                ' every mapped column from the posted values, not only the ones the user changed.
                _db.Entry(activity).State = EntityState.Modified
                Try
                    _db.SaveChanges()
                Catch ex As System.Data.Entity.Infrastructure.DbUpdateConcurrencyException
                    ' When the row changed or vanished since it was loaded, the posted values are
                    ' saved as a brand-new activity copying each listed field and the job roles;
                    ' the original is detached so the second SaveChanges inserts only the copy.
                    Dim newActivity As New Activity With {
                        .ChartOrder = activity.ChartOrder,
                        .CheckNoOfItems = activity.CheckNoOfItems,
                        .Colour = activity.Colour,
                        .Description = activity.Description,
                        .Instant = activity.Instant,
                        .PrescriptionRelated = activity.PrescriptionRelated,
                        .ShowOnErrorRecordings = activity.ShowOnErrorRecordings,
                        .TargetElapsedMins = activity.TargetElapsedMins,
                        .JobRoles = activity.JobRoles
                    }
                    _db.Activities.Add(newActivity)
                    _db.Entry(activity).State = EntityState.Detached
                    _db.SaveChanges()

                End Try

                Return Json(New With {.success = True}, JsonRequestBehavior.AllowGet)
            End If
            ' Invalid input re-renders the form; job roles are reloaded from the stored record so
            ' the partial shows the saved roles rather than what model binding left on the posted
            ' object.
            ViewBag.CanDelete = CanDeleteActivity(activity.ActivityID)
            Dim storedActivity As Activity = _db.GetActivity(activity.ActivityID)
            activity.JobRoles = storedActivity.JobRoles
            storedActivity = Nothing
            Return PartialView(activity)
        End Using
    End Function


    Function Create() As ActionResult
        Using _db = New ApplicationDbContext
            Dim isAdmin = (From c As System.Security.Claims.Claim In TryCast(User.Identity, ClaimsIdentity).Claims
                           Where c.Type = "ACTIVITIES").Select(Function(c) c.Value).FirstOrDefault()

            'Check permission
            If isAdmin <> "ADMIN" Then
                Return RedirectToAction("Index", "Activities")

            End If
            ' The new activity goes to the end of the chart: with 5 activities stored it gets
            ' ChartOrder 6.
            Dim newChartOrder As Integer = (From d In _db.Activities Select d).Count + 1
            Dim activity As New Activity() With {
                    .ChartOrder = newChartOrder,
                    .CheckNoOfItems = False,
                    .Colour = Nothing,
                    .Description = My.Resources.DisplayResources._New & " " & My.Resources.DisplayResources.Activity,
                    .Instant = False,
                    .PrescriptionRelated = True,
                    .TargetElapsedMins = 0
                    }
            Try
                _db.Activities.Add(activity)
                _db.SaveChanges()
                ' Reloading through GetActivity after the insert gives the Edit partial the record
                ' as stored, with its generated ActivityID.
                activity = _db.GetActivity(activity.ActivityID)
            Catch ex As Exception
                ' Logging is wrapped in its own Try so that a failure to signal the error still
                ' ends with the 400 response.
                Try
                    ErrorSignal.FromCurrentContext().Raise(ex)
                Catch ex2 As Exception
                End Try
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End Try
            ' A freshly created activity has no events, sequences or filters referring to it, so
            ' deletion is offered without calling CanDeleteActivity.
            ViewBag.canDelete = True
            Return PartialView("Edit", activity)
        End Using
    End Function

    <HttpPost>
    <ValidateAntiForgeryToken>
    <ActionName("Delete")>
    Function DeleteConfirmed(id As Long) As ActionResult
        Using _db = New ApplicationDbContext

                'Check permission
                Dim isAdmin = (From c As System.Security.Claims.Claim In TryCast(User.Identity, ClaimsIdentity).Claims
                               Where c.Type = "ACTIVITIES").Select(Function(c) c.Value).FirstOrDefault()

                If isAdmin <> "ADMIN" Then
                    Return RedirectToAction("Index", "Activities")
                End If
                Dim activity As Activity = _db.GetActivity(id)
                ' Any failure in removal or saving, including references that block the delete, is
                ' logged and returned as success false with the exception message instead of an
                ' error status.
                Try
                    _db.Activities.Remove(activity)
                    _db.SaveChanges()
                Catch ex As Exception
                    Try
                        ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch ex2 As Exception
                    End Try
                    Return Json(New With {.success = False, .error = ex.Message}, JsonRequestBehavior.AllowGet)
                End Try
                Return Json(New With {.success = True, .error = ""}, JsonRequestBehavior.AllowGet)

            End Using
    End Function

    Public Function AddJobRolesToActivity(ByVal activityId As Integer, ByVal jobRoleIds As String) As ActionResult
        Using _db = New ApplicationDbContext

                Dim isAdmin = (From c As System.Security.Claims.Claim In TryCast(User.Identity, ClaimsIdentity).Claims
                               Where c.Type = "ACTIVITIES").Select(Function(c) c.Value).FirstOrDefault()
                'Check permission
                If isAdmin <> "ADMIN" Then
                    ' These job-role actions answer 403 to non-admins, unlike Edit, Create and
                    ' Delete, which redirect to Index.
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim targetActivity As Activity = _db.GetActivity(activityId)
                ' jobRoleIds is a comma-separated list such as "4,9"; each entry goes through
                ' CInt, so a non-numeric entry throws. IDs with no matching job role are skipped
                ' quietly.
                Dim jobroles = Split(jobRoleIds, ",")
                For Each Str As String In jobroles
                    Dim jobRoleId As Integer = CInt(Str)
                    Dim jobRoleToAdd As JobRole = _db.JobRoles.FirstOrDefault(Function(jr) jr.JobRoleID = jobRoleId)
                    If Not IsNothing(jobRoleToAdd) Then
                        targetActivity.JobRoles.Add(jobRoleToAdd)
                    End If
                    jobRoleToAdd = Nothing
                Next
                ' One SaveChanges writes all the added links together after the loop.
                _db.SaveChanges()

                ViewBag.activityId = activityId

                Return PartialView("JobRolesList", targetActivity.JobRoles.ToList())

            End Using
    End Function

    Public Function RemoveJobRolesFromActivity(ByVal activityId As Integer, ByVal jobRoleId As Integer) As ActionResult
        Using _db = New ApplicationDbContext

                Dim isAdmin = (From c As System.Security.Claims.Claim In TryCast(User.Identity, ClaimsIdentity).Claims
                               Where c.Type = "ACTIVITIES").Select(Function(c) c.Value).FirstOrDefault()
                'Check permission
                If isAdmin <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If
                Dim targetActivity As Activity = _db.GetActivity(activityId)
                If Not IsNothing(targetActivity) Then
                    Try
                        ' The role to drop is looked up in the activity's own collection, so only
                        ' a role already linked to this activity can match; errors while removing
                        ' or saving return 500.
                        targetActivity.JobRoles.Remove(targetActivity.JobRoles.Find(Function(jr) jr.JobRoleID = jobRoleId))
                        _db.SaveChanges()
                    Catch ex As Exception
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)

                    End Try
                Else
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If

                ' The partial needs activityId to build its links for further changes to the same
                ' activity.
                ViewBag.activityId = activityId
                Return PartialView("JobRolesList", targetActivity.JobRoles.ToList())
            End Using
    End Function

    Public Function GetJobRolesChooser(ByVal activityId As Integer) As PartialViewResult
        Using _db = New ApplicationDbContext
            ' Whatever getRemainingJobRolesForActivity returns is passed straight to the chooser
            ' partial; this action makes no permission check.
            Dim jobRolesList As IEnumerable(Of JobRole) = _db.getRemainingJobRolesForActivity(activityId)

            Return PartialView("ChooseJobRolesList", jobRolesList)
        End Using
    End Function

    Private Function CanDeleteActivity(Id As Integer) As Boolean
        Using _db = New ApplicationDbContext
            ' Deletion is offered only when nothing refers to the activity: no events, no
            ' prescription-type scanning sequences and no homepage tab filter on ActivityId
            ' listing it.
            Dim countEvents As Integer = (From e As [Event] In _db.Events Where e.ActivityID = Id).Count
            If IsNothing(countEvents) Then
                countEvents = 0
            End If
            Dim countSequences As Integer = (From s As PrescriptionTypeScanningSequence In _db.PrescriptionTypeScanningSequences Where s.ActivityId = Id).Count
            If IsNothing(countSequences) Then
                countSequences = 0
            End If
            ' Values holds a comma-separated ID list, and commas are added on both sides to match
            ' whole entries only: for Values "3,12", Id 12 matches because ",3,12," contains
            ' ",12,", while Id 1 does not match because ",1," is not found.
            Dim countHomePageTabCriteria As Integer = (From f As HomepageTabFilter In _db.HomepageTabFilters Where f.FieldToFilter = "ActivityId" And ("," & f.Values & ",").Contains("," & Id.ToString & ",")).Count
            If IsNothing(countHomePageTabCriteria) Then
                countHomePageTabCriteria = 0
            End If

            Dim sum = countEvents + countSequences + countHomePageTabCriteria
            Return (sum = 0)
        End Using
    End Function


End Class

End Namespace
