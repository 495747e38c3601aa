Imports System.Data.Entity
Imports System.Net
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports PagedList
Imports PTSModels

Namespace Controllers
Public Class WardGroupsController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Returns only the page shell; the partial views and JSON results below are loaded into it by
    ''' later requests.
    ''' </summary>
    Function Index() As ActionResult
        Return View()
    End Function

    ''' <summary>
    ''' Returns, as JSON that a GET may read, the ward groups that SearchWardGroupsForUser finds for
    ''' the signed-in user's id and the query text q.
    ''' </summary>
    Function WardGroupsSearch(ByVal q As String) As JsonResult
        Using db As New ApplicationDbContext
            ' In Visual Basic a Nothing string compares equal to "", so both a missing query and
            ' an empty one skip the search.
            If q <> "" Then
                Dim wardGroups = db.SearchWardGroupsForUser(User.Identity.GetUserId, q)
                Return Json(wardGroups, JsonRequestBehavior.AllowGet)
            Else
                ' A Nothing result makes MVC send an empty response, not an empty JSON array, so
                ' the caller must handle a blank body.
                Return Nothing
            End If
        End Using
    End Function

    ' GET: WardGroups/Edit/5
    Function Edit(ByVal id As Integer?) As ActionResult
        ' Without an id the request is rejected before any database work is done.
        If IsNothing(id) Then Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        Using db As New ApplicationDbContext
            Dim wardGroup = db.GetWardGroup(id)
            If IsNothing(wardGroup) Then
                Return HttpNotFound()
            End If
            'If instructed to check for deletion, evaluates to see if a ward is being used in a collection site.
            Dim canDelete = db.Wards.SelectMany(Function(w) w.WardGroups,
                           Function(w, g) New With {w, g}).Where(Function(g) g.g.WardGroupID = id And g.g.CollectionTimes.Count > 0).Count
            ' The count is the number of ward and group pairs for this group where the group has
            ' at least one collection time. For example, two wards and one time give 2, so delete
            ' is hidden. A group with times but no wards gives 0, so delete is shown.
            If canDelete > 0 Then
                ViewBag.canDelete = False
            Else
                ViewBag.canDelete = True
            End If
            ' Sent as a partial view so the client can insert it into the Index page.
            Return PartialView(wardGroup)
        End Using
    End Function

    'POST: WardGroups/Edit/5
    <HttpPost>
    <ValidateAntiForgeryToken>
    Function Edit(ByVal wardgroup As WardGroup) As ActionResult
        Using db As New ApplicationDbContext
            ' Each write action repeats this gate: the first claim of type WARDGROUPS must hold
            ' the value ADMIN. With no such claim, FirstOrDefault gives Nothing, which differs
            ' from "ADMIN", so the request gets 403.
            Dim claims = TryCast(User.Identity, System.Security.Claims.ClaimsIdentity).Claims
            If claims.Where(Function(c) c.Type = "WARDGROUPS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            If ModelState.IsValid Then
                ' Marking the posted, untracked object as Modified makes SaveChanges write every
                ' mapped column from the posted values, not only the ones the user changed.
                db.Entry(wardgroup).State = EntityState.Modified
                db.SaveChanges()
                ' Success comes back as JSON while an invalid model comes back as HTML, so the
                ' client tells the two apart by the kind of content it gets.
                Return Json(New With {.success = True}, JsonRequestBehavior.AllowGet)
            End If
            'model state wasn't valid, see if they're trying to delete a ward group that has a ward that's used in a collection
            Dim canDelete = db.Wards.SelectMany(Function(w) w.WardGroups,
                           Function(w, g) New With {w, g}).Where(Function(g) g.g.WardGroupID = wardgroup.WardGroupID And g.g.CollectionTimes.Count > 0).Select(Function(g) g.w).Count
            'if not then show the delete button option
            If canDelete > 0 Then
                ' The flag is worked out the same way as in the GET action, this time counting the
                ' wards of this group when the group has collection times.
                ViewBag.canDelete = False
            Else
                ViewBag.canDelete = True
            End If
            'the wardgroup can't be edited to the new changes but 
            'the user can still delete the wardgroup if there are no wards assigned to collection times on that wardgroup
            Return PartialView(wardgroup)
        End Using
    End Function

    'POST: WardGroups/Create
    <HttpPost>
    <ValidateAntiForgeryToken>
    Function Create(ByVal WardIds As String, ByVal UsedForCollection As Boolean) As ActionResult
        Using db As New ApplicationDbContext()
            Dim claims = TryCast(User.Identity, System.Security.Claims.ClaimsIdentity).Claims
            If claims.Where(Function(c) c.Type = "WARDGROUPS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            ' The new group gets a placeholder description built from two resource strings joined
            ' by a space; the user renames it later through Edit.
            Dim NewWardGroupDescription As String = My.Resources.DisplayResources._New + " " + My.Resources.DisplayResources.WardGroup
            Dim newwardgroup = New WardGroup With {
                .Description = NewWardGroupDescription,
                .UsedForCollection = UsedForCollection
            }
            Try
                ' This first save assigns the WardGroupID that the ward links and the reload below
                ' depend on.
                db.WardGroups.Add(newwardgroup)
                db.SaveChanges()
                newwardgroup.Wards = New List(Of Ward)
                ' Empty entries are dropped, so "3,,7," yields 3 and 7. Each entry is converted to
                ' Integer implicitly. A non-numeric entry throws, and the request ends in 400, but
                ' the group row saved above stays in place.
                For Each wardId As Integer In Split(WardIds, ",").Where(Function(s) s <> "")
                    ' An id with no matching ward gives Nothing and is skipped, so unknown ids are
                    ' ignored without an error.
                    Dim ward = db.GetWard(wardId, False)
                    If Not IsNothing(ward) Then
                        newwardgroup.Wards.Add(ward)
                    End If
                    ward = Nothing
                Next
                db.SaveChanges()
                ' The group is reloaded through GetWardGroup so the Edit view receives it with its
                ' attached wards.
                newwardgroup = db.GetWardGroup(newwardgroup.WardGroupID)
            Catch ex As Exception
                ' A failure while logging is swallowed so that the status code below is still
                ' returned.
                Try
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch exx As Exception

                End Try
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End Try
            ' A newly created group has no collection times, so delete is offered straight away.
            ViewBag.canDelete = True
            Return PartialView("Edit", newwardgroup)
        End Using
    End Function

    'don't allow to be deleted if certain circumstances occur, i.e. a ward gets moved to a collection time
    'POST: WardGroups/Delete/5
    <HttpPost>
    <ValidateAntiForgeryToken>
    <ActionName("Delete")>
    Function DeleteConfirmed(ByVal id As Long) As ActionResult
        Using db As New ApplicationDbContext
            Dim claims = TryCast(User.Identity, System.Security.Claims.ClaimsIdentity).Claims
            If claims.Where(Function(c) c.Type = "WARDGROUPS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            ' If no group has this id, Remove throws and the catch below reports the message as
            ' JSON.
            Dim wardGroup = db.GetWardGroup(id)
            Try
                db.WardGroups.Remove(wardGroup)
                db.SaveChanges()
                ' Both outcomes are JSON with a success flag, so the client reads success and
                ' error rather than the HTTP status.
                Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch exx As Exception

                End Try
                'return an error status message to the client
                Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
            End Try
        End Using
    End Function

    <HttpPost>
    <ValidateAntiForgeryToken>
    Function AddWardsToWardGroup(ByVal wardGroupId As Integer, ByVal wardIds As String)
        Using db As New ApplicationDbContext
            Dim claims = TryCast(User.Identity, System.Security.Claims.ClaimsIdentity).Claims
            If claims.Where(Function(c) c.Type = "WARDGROUPS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            Dim wardGroup = db.GetWardGroup(wardGroupId)
            Try
                ' Entries are not filtered here, so "3,7," ends with an empty entry that fails the
                ' Integer conversion. The catch then returns 500, and the wards added before it
                ' are not saved because SaveChanges is never reached. A missing group fails the
                ' same way when Wards is read.
                For Each wardId As Integer In Split(wardIds, ",")
                    Dim ward = db.GetWard(wardId, False)
                    If Not IsNothing(ward) Then
                        wardGroup.Wards.Add(ward)
                    End If
                    ward = Nothing
                Next
                db.SaveChanges()
                ' The group is reloaded and its id is put in ViewBag so the WardsList view can
                ' render its row actions against this group.
                wardGroup = db.GetWardGroup(wardGroupId)
                ViewBag.wardGroupId = wardGroupId
                Return PartialView("WardsList", wardGroup.Wards.ToList)
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch exx As Exception

                End Try
                Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
            End Try
        End Using
    End Function

    <HttpPost>
    <ValidateAntiForgeryToken>
    Function RemoveWardFromWardGroup(ByVal wardGroupId As Integer, ByVal wardId As Integer)
        Using db As New ApplicationDbContext
            Dim claims = TryCast(User.Identity, System.Security.Claims.ClaimsIdentity).Claims
            If claims.Where(Function(c) c.Type = "WARDGROUPS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            Dim wardGroup = db.GetWardGroup(wardGroupId)
            Try
                If Not IsNothing(wardGroup) Then
                    Try
                        ' Find returns Nothing when the ward is not in the group. Removing Nothing
                        ' changes nothing, so the same list is sent back.
                        wardGroup.Wards.Remove(wardGroup.Wards.Find(Function(a) a.WardID = wardId))
                        db.SaveChanges()
                    Catch ex As Exception
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    End Try
                Else
                    ' A missing group returns 400 before the list is rebuilt.
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If
                wardGroup = db.GetWardGroup(wardGroupId)
                ViewBag.wardGroupId = wardGroupId
                Return PartialView("WardsList", wardGroup.Wards.ToList)
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch exx As Exception

                End Try
                ' The outer catch returns Nothing, which gives an empty response, unlike the
                ' status codes returned in the branches above.
                Return Nothing
            End Try
        End Using
    End Function

    Function GetWardsChooser(ByVal wardGroupId As Integer, ByVal ShowUsedForCollection As Boolean) As PartialViewResult
        Using db As New ApplicationDbContext
            Dim wards As List(Of Ward)
            ' A wardGroupId of 0 lists all of the user's wards. Any other id takes its list from
            ' getRemainingWardsForWardGroup for that group and user.
            If wardGroupId = 0 Then
                wards = db.GetWardListForUser(User.Identity.GetUserId, False)
            Else
                wards = db.getRemainingWardsForWardGroup(wardGroupId, User.Identity.GetUserId)
            End If
            ' The flag is passed through unchanged for the ChooseWardsList view to use.
            ViewBag.ShowUsedForCollection = ShowUsedForCollection
            Return PartialView("ChooseWardsList", wards)
        End Using
    End Function

    <HttpPost>
    <ValidateAntiForgeryToken>
    Function AddWardGroupTimeToWardGroup(ByVal wardGroupId As Integer, ByVal wardGroupTime As String) As ActionResult
        Using db As New ApplicationDbContext
            Dim claims = TryCast(User.Identity, System.Security.Claims.ClaimsIdentity).Claims
            If claims.Where(Function(c) c.Type = "WARDGROUPS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            Dim wardGroup = db.GetWardGroup(wardGroupId)
            Try
                If Not IsNothing(wardGroup) Then
                    ' The time text is stored exactly as posted, with no parsing. The WardGroupID
                    ' is set on the new row as well as being implied by adding it to the group's
                    ' collection.
                    wardGroup.CollectionTimes.Add(New WardGroupTime With {.CollectionTime = wardGroupTime, .WardGroupID = wardGroupId})
                    db.SaveChanges()
                End If
                ' If the group was not found, nothing was added and this reload gives Nothing.
                ' Reading CollectionTimes then throws, and the catch returns an empty response.
                wardGroup = db.GetWardGroup(wardGroupId)
                ViewBag.wardGroupId = wardGroupId
                Return PartialView("WardGroupTimesList", wardGroup.CollectionTimes.ToList)
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch exx As Exception

                End Try
                Return Nothing
            End Try
        End Using
    End Function

    <HttpPost>
    <ValidateAntiForgeryToken>
    Function RemoveWardGroupTimeFromWardGroup(ByVal wardGroupId As Integer, ByVal wardGroupTimeId As Integer) As ActionResult
        Using db As New ApplicationDbContext
            Dim claims = TryCast(User.Identity, System.Security.Claims.ClaimsIdentity).Claims
            If claims.Where(Function(c) c.Type = "WARDGROUPS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            Dim wardGroup = db.GetWardGroup(wardGroupId)
            Try
                If Not IsNothing(wardGroup) Then
                    ' Find returns Nothing for an id that is not on this group. Entry then throws
                    ' inside the inner Try, which gives 500. Setting the state to Deleted removes
                    ' the time row itself, not just its link to the group.
                    Dim wardGroupTime = wardGroup.CollectionTimes.Find(Function(a) a.WardGroupTimeID = wardGroupTimeId)
                    Try
                        db.Entry(wardGroupTime).State = EntityState.Deleted
                        db.SaveChanges()
                    Catch ex As Exception
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    End Try
                Else
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If
                ' The group is reloaded after the delete so the returned list no longer includes
                ' the removed time.
                wardGroup = db.GetWardGroup(wardGroupId)
                ViewBag.wardGroupId = wardGroupId
                Return PartialView("WardGroupTimesList", wardGroup.CollectionTimes.ToList)
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch exx As Exception

                End Try
                Return Nothing
            End Try
        End Using
    End Function

End Class
End Namespace
