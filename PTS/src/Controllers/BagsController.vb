Imports System.Net
Imports System.Data.Entity
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports PTSModels
Imports System.Security.Claims

Namespace Controllers
''' <summary>
''' Serves the bag administration screens: it creates bags for wards, edits and deletes them,
''' changes which wards and prescription types a bag is linked to, and returns search results and
''' chooser lists. Every action opens its own ApplicationDbContext, does its work and saves through
''' that one context. Changes are allowed only when the user's "BAGS" claim is "ADMIN". Results go
''' back as JSON with success and error fields, or as partial views for the page to swap in. The
''' chooser actions fill the lists that the page later posts as comma-separated id strings to
''' Create, AddWardsToBag and AddTypesToBag.
''' </summary>
Public Class BagsController
    Inherits System.Web.Mvc.Controller

    Function Index() As ActionResult
        Return View()
    End Function

    '
    ' GET: /Bags/GetCreateBagChooser
    Function GetCreateBagChooser(userId As String) As PartialViewResult
        ' The userId argument is replaced with the signed-in user's id, so the lists below always
        ' belong to the caller, whatever the request sent.
        userId = User.Identity.GetUserId()
        Using db As New ApplicationDbContext

            ' get list of wards for user
            Dim wardslist = db.GetWardListForUser(userId, False)
            ' The chooser offers only prescription types this user may create. Create later reads
            ' the chosen ids as its comma-separated typelist.
            ViewBag.PrescriptionTypes = db.getPrescriptionTypeListForUser(userId, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, False)
            ViewBag.typeslist = db.GetBagTypeDescriptions()

            ' The ward list is the view model. Type ids and type descriptions travel in ViewBag.
            Return PartialView("CreateBagChooser", wardslist)
        End Using
    End Function

    '
    ' POST: /Bags/Create
    <HttpPostAttribute()>
    <ValidateAntiForgeryTokenAttribute()>
    Function Create(wardlist As String, noOfBags As Int32, multiWardBags As Boolean, typelist As String, Optional typedescription As String = "") As JsonResult
        ' The permission check, creation and error handling all run inside this context, and every
        ' new bag is saved together by the one SaveChanges call after the loop.
        Using db As New ApplicationDbContext

            'check permission
            If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "BAGS").Select(Function(c) c.Value).FirstOrDefault = "ADMIN" Then
                ' message holds the description being built for the current multi-ward-mode bag.
                ' bagnum is the count of existing matching bags used for numbering. previouslinks
                ' counts the finished outer iterations, so it always equals i - 1 when read.
                Dim message As String = ""
                Dim newBag As Bag
                Dim bagnum As Integer = 0
                Dim previouslinks As Integer = 0

                Try
                    ' An empty ward list returns a "No Wards" error built from resource strings
                    ' instead of throwing.
                    If wardlist <> "" Then
                        ' Each outer iteration creates either one bag covering every listed ward,
                        ' or one bag for each listed ward.
                        For i As Integer = 1 To noOfBags

                            If multiWardBags Then
                                ' create a multi-ward bag contains all wards
                                ' bag name is "Multiple Ward Bag x"
                                newBag = New Bag
                                ' The type label in the name comes from the free-text
                                ' typedescription if one is given. Otherwise it is the description
                                ' of the first id in typelist. Otherwise it stays empty and the
                                ' name uses only the resource word for Bag.
                                Dim bagtype As String = ""
                                If typedescription <> "" Then
                                    bagtype = typedescription
                                Else
                                    If typelist <> "" Then
                                        bagtype = Split(typelist, ",")(0)
                                        bagtype = db.GetPrescriptionType(CInt(bagtype)).Description
                                    End If
                                End If

                                ' With no comma the list holds a single ward, so numbering follows
                                ' that ward's own bags rather than the global multi-ward count.
                                If Not wardlist.Contains(",") Then
                                    ' only one ward in the list, so get number of bags already created for this ward so we can get next sequential number for this bag
                                    Dim bagWard As Ward = db.GetWard(CInt(wardlist), False)
                                    If Not IsNothing(bagWard.Bags) Then
                                        If bagtype = "" Then
                                            ' The suffix is i + count - previouslinks, which is
                                            ' count + 1 because previouslinks is i - 1. For
                                            ' example, 3 matching bags on i = 2 gives bagnum 2 and
                                            ' suffix 4. If Bags is Nothing, bagnum keeps its
                                            ' earlier value.
                                            bagnum = (bagWard.Bags.Where(Function(wb) wb.Description.Contains(" - " & My.Resources.DisplayResources.Bag)).Count) - previouslinks
                                        Else
                                            bagnum = (bagWard.Bags.Where(Function(wb) wb.Description.Contains(" - " & bagtype)).Count) - previouslinks
                                        End If
                                    End If
                                    message = bagWard.Description & " - " & IIf(bagtype = "", "", bagtype & " ") & My.Resources.DisplayResources.Bag & " " & (i + bagnum).ToString
                                Else
                                    ' more than one ward in the list so get number of bags already created for multi-ward bags for this list of wards
                                    ' need a match on the differnt bag types
                                    If i = 1 Then
                                        ' The count covers all bags whose first eight characters
                                        ' equal the Multiple resource text, not just those for
                                        ' this ward list. It runs only on the first iteration, so
                                        ' later bags are numbered count + 1, count + 2, and so on.
                                        bagnum = (From bc In db.Bags Where Left(bc.Description, 8) = My.Resources.DisplayResources.Multiple).Count
                                    End If
                                    message = (My.Resources.DisplayResources.Multiple & " " & My.Resources.DisplayResources.Ward & " - " & IIf(bagtype = "", "", " " & bagtype & " ") & My.Resources.DisplayResources.Bag & " " & (i + bagnum).ToString)
                                End If

                                newBag.Description = message
                                newBag.TypeDescription = typedescription
                                newBag.Wards = New List(Of Ward)
                                ' Every listed ward id is converted with CInt, so a non-numeric id
                                ' throws and the catch below returns its message. Ids with no
                                ' matching ward are skipped, so the bag links only to wards that
                                ' exist.
                                For Each w As String In Split(wardlist, ",")
                                    Dim newWardId As Integer = CInt(w)
                                    Dim bagWard As Ward = db.GetWard(newWardId, False)
                                    If Not IsNothing(bagWard) Then
                                        newBag.Wards.Add(bagWard)
                                    End If
                                    bagWard = Nothing
                                Next
                                ' Every type in typelist is linked to the bag, not just the first
                                ' one used for the name. Unknown ids are skipped.
                                If typelist <> "" Then
                                    newBag.PrescriptionTypes = New List(Of PrescriptionType)
                                    For Each t As String In Split(typelist, ",")
                                        Dim newTypeId As Integer = CInt(t)
                                        Dim foundType As PrescriptionType = db.PrescriptionTypes.Where(Function(pt) pt.PrescriptionTypeID = newTypeId).FirstOrDefault
                                        If Not IsNothing(foundType) Then
                                            newBag.PrescriptionTypes.Add(foundType)
                                        End If
                                        foundType = Nothing
                                    Next
                                End If
                                ' The bag is only added to the context here. Nothing is written
                                ' until SaveChanges after the outer loop, so an exception part-way
                                ' through saves none of the bags.
                                db.Bags.Add(newBag)
                            Else
                                ' create a bag for each ward in the list
                                For Each w As String In Split(wardlist, ",")
                                    Dim newWardId As Integer = CInt(w)
                                    Dim bagWard As Ward = db.GetWard(newWardId, False)
                                    ' bagnum is reset for each ward so one ward's count never
                                    ' carries into the next ward's numbering.
                                    bagnum = 0
                                    newBag = New Bag
                                    ' A ward id with no matching ward produces no bag at all.
                                    If Not IsNothing(bagWard) Then

                                        Dim defaultbagtype As String = ""
                                        If typedescription <> "" Then
                                            defaultbagtype = typedescription
                                        Else
                                            If typelist <> "" Then
                                                defaultbagtype = Split(typelist, ",")(0)
                                                defaultbagtype = db.GetPrescriptionType(CInt(defaultbagtype)).Description
                                            End If
                                        End If

                                        ' This uses the same numbering rule as the single-ward
                                        ' multi-ward case: each ward's suffix is its own
                                        ' matching-bag count + 1 on every iteration.
                                        If Not IsNothing(bagWard.Bags) Then

                                            If defaultbagtype = "" Then
                                                bagnum = (bagWard.Bags.Where(Function(wb) wb.Description.Contains(" - " & My.Resources.DisplayResources.Bag)).Count) - previouslinks
                                            Else
                                                bagnum = (bagWard.Bags.Where(Function(wb) wb.Description.Contains(" - " & defaultbagtype)).Count) - previouslinks
                                            End If

                                        End If

                                        ' The name has the form "<ward> - [<type> ]<Bag> <n>". The
                                        ' same type text is also what later counts match on
                                        ' through " - " & type.
                                        newBag.Description = bagWard.Description & " - " & IIf(defaultbagtype = "", "", defaultbagtype & " ") & My.Resources.DisplayResources.Bag & " " & (i + bagnum).ToString

                                        newBag.TypeDescription = typedescription
                                        newBag.Wards = New List(Of Ward)
                                        newBag.Wards.Add(bagWard)
                                        If typelist <> "" Then
                                            newBag.PrescriptionTypes = New List(Of PrescriptionType)
                                            For Each t As String In Split(typelist, ",")
                                                Dim newTypeId As Integer = CInt(t)
                                                Dim foundType As PrescriptionType = db.PrescriptionTypes.Where(Function(pt) pt.PrescriptionTypeID = newTypeId).FirstOrDefault
                                                If Not IsNothing(foundType) Then
                                                    newBag.PrescriptionTypes.Add(foundType)
                                                End If
                                                foundType = Nothing
                                            Next
                                        End If
                                        db.Bags.Add(newBag)
                                    End If
                                    bagWard = Nothing
                                Next
                            End If
                            ' Incremented once per outer iteration in both modes, so the
                            ' subtraction above cancels the growth of i.
                            previouslinks = previouslinks + 1
                        Next
                        db.SaveChanges()

                        ViewBag.noOfWards = db.GetWardListForUser(User.Identity.GetUserId, False).Count
                        Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
                    Else
                        Return Json(New With {.success = False, .[error] = My.Resources.DisplayResources.No & " " & My.Resources.DisplayResources.Wards}, JsonRequestBehavior.AllowGet)
                    End If
                Catch ex As Exception
                    ' Logging is wrapped in its own Try so a failure in Elmah cannot replace the
                    ' JSON error sent to the caller.
                    Try
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Catch ignore As Exception
                    End Try
                    Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
                End Try
            Else
                ' Callers without the admin claim get a JSON failure rather than an HTTP status,
                ' unlike the other changing actions.
                Return Json(New With {.success = False, .[error] = "forbidden"}, JsonRequestBehavior.AllowGet)
            End If
        End Using
    End Function

    ' GET: /Bags/Edit/5
    Function Edit(ByVal id As Integer?) As ActionResult

        ' A missing id is a bad request. An id with no bag gives 404 below.
        If IsNothing(id) Then
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If

        Using db As New ApplicationDbContext
            Dim currentBag As Bag = db.GetBag(id)
            If IsNothing(currentBag) Then
                Return HttpNotFound()
            Else

                ' check bag has no patient records before allowing deletion
                If (From p In db.Prescriptions Where p.BagId = id).Count > 0 Then
                    ' this bag has records so can't delete it
                    ViewBag.canDelete = False
                Else
                    ' canDelete is true only when no prescription refers to this bag, and the view
                    ' uses it to offer deletion.
                    ViewBag.canDelete = True
                End If
                ' The view gets counts of the user's wards and creatable types, not the lists
                ' themselves.
                ViewBag.noOfWards = db.GetWardListForUser(User.Identity.GetUserId, False).Count
                ViewBag.noOftypes = db.getPrescriptionTypeListForUser(User.Identity.GetUserId, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, False, 0).Count
                Return PartialView(currentBag)
            End If
        End Using

    End Function

    '
    ' POST: /Bags/Edit
    <HttpPostAttribute()>
    Function Edit(ByVal bag As Bag) As ActionResult
        ' Saving and re-displaying the form both happen inside this context, after the admin claim
        ' check.
        Using db As New ApplicationDbContext

            ' check permission
            If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "BAGS").Select(Function(c) c.Value).FirstOrDefault = "ADMIN" Then

                If ModelState.IsValid Then
                    ' The posted bag is attached as Modified, so all of its scalar fields,
                    ' including ones the form left empty, are written over the stored row.
                    db.Entry(bag).State = EntityState.Modified
                    db.SaveChanges()
                    Return Json(New With {.success = True}, JsonRequestBehavior.AllowGet)

                Else
                    ' When the posted model is invalid, the same ViewBag values as the GET action
                    ' are rebuilt so the form can be shown again.
                    Dim deletedBag As Bag
                    If (From p In db.Prescriptions Where p.BagId = bag.BagID).Count > 0 Then
                        ' this bag has records so cant delete it
                        ViewBag.canDelete = False
                    Else
                        ViewBag.canDelete = True
                    End If
                    ViewBag.noOfWards = db.GetWardListForUser(User.Identity.GetUserId, False).Count
                    ViewBag.noOftypes = db.getPrescriptionTypeListForUser(User.Identity.GetUserId, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, False, 0).Count
                    deletedBag = db.GetBag(bag.BagID)
                    ' Copies the stored bag's ward links onto the posted object so the redisplayed
                    ' partial still shows the bag's wards.
                    bag.Wards = deletedBag.Wards
                    deletedBag = Nothing
                    Return PartialView(bag)
                End If
            Else
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
        End Using

    End Function

    '
    ' POST: /Bags/Delete/5
    <HttpPostAttribute()>
    <ActionName("Delete")>
    Function DeleteConfirmed(id As Int32) As ActionResult
        ' Deletion runs only for admin callers and does nothing to linked wards or types before
        ' Remove.
        Using db As New ApplicationDbContext

            ' check permission
            If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "BAGS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            Dim currentBag As Bag = db.GetBag(id)
            Try
                ' Any failure from Remove or SaveChanges, for example when rows still refer to the
                ' bag, comes back as JSON with the exception message.
                db.Bags.Remove(currentBag)
                db.SaveChanges()
                Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
            Catch ex As Exception
                Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
            End Try
        End Using
    End Function

    '
    ' GET: /Bags/BagsSearch
    Function BagsSearch(q As String) As JsonResult
        Using db As New ApplicationDbContext
            ' A search term is required. An empty or missing q falls through to return Nothing,
            ' and then no JSON is produced.
            If q <> "" Then
                ' search for bags with given search term in their description for current user
                Dim bags As IEnumerable = db.SearchBagsForUser(User.Identity.GetUserId(), q)
                Return Json(bags, JsonRequestBehavior.AllowGet)

            End If
        End Using
        Return Nothing
    End Function

    ' POST: /Bags/BagSearch
    <HttpPostAttribute()>
    Function BagSearch(q As String) As JsonResult
        ' This runs the same user-scoped search as BagsSearch, but is reached by POST.
        Using db As New ApplicationDbContext
            If q <> "" Then
                ' search for bags with given search term in their description and types for current user
                Dim bags As IEnumerable = db.SearchBagsForUser(User.Identity.GetUserId(), q)
                Return Json(bags, JsonRequestBehavior.AllowGet)

            End If
        End Using
        Return Nothing
    End Function

    '
    ' GET: /Bags/GetBagWardsChooser
    Function GetBagWardsChooser(bagId As Integer, userId As String) As PartialViewResult
        ' The passed userId is overwritten with the signed-in user's id before the remaining wards
        ' are fetched.
        userId = User.Identity.GetUserId()
        Using db As New ApplicationDbContext

            ' get list of wards for user
            Dim wardslist = db.getRemainingWardsForBag(bagId, userId)

            Return PartialView("ChooseBagWardsList", wardslist)
        End Using

    End Function

    '
    ' GET: /Bags/GetBagTypesChooser
    Function GetBagTypesChooser(bagId As Integer, userId As String) As PartialViewResult
        ' The passed userId is overwritten with the signed-in user's id here too.
        userId = User.Identity.GetUserId()
        Using db As New ApplicationDbContext

            ' get list of types for user that are not currently associated with this bag
            Dim typeslist = db.getRemainingTypesForBag(bagId, userId)

            Return PartialView("ChooseBagTypesList", typeslist)
        End Using
    End Function

    '
    ' POST: /Bags/RemoveWardFromBag
    <HttpPostAttribute()>
    <ValidateAntiForgeryTokenAttribute()>
    Function RemoveWardFromBag(bagId As Integer, wardId As Integer) As ActionResult
        ' The ward link is removed only after the admin claim check. The updated ward list is then
        ' returned for the page.
        Using db As New ApplicationDbContext

            ' check permission
            If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "BAGS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            Dim currentBag As Bag = db.GetBag(bagId)
            ' Find relies on Wards being a List. When no linked ward has wardId, Find returns
            ' Nothing, Remove does nothing and the save changes no links.
            currentBag.Wards.Remove(currentBag.Wards.Find(Function(a) a.WardID = wardId))
            db.SaveChanges()

            ' The WardsList partial reads bagID from ViewBag to build links for this bag.
            ViewBag.bagID = bagId
            Return PartialView("WardsList", currentBag.Wards)

        End Using
    End Function

    '
    ' POST: /Bags/AddWardsToBag
    <HttpPostAttribute()>
    <ValidateAntiForgeryTokenAttribute()>
    Function AddWardsToBag(bagId As Integer, wardIds As String) As ActionResult
        ' Ward ids arrive as one comma-separated string from the ward chooser.
        Using db As New ApplicationDbContext

            ' check permission
            If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "BAGS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            Dim currentBag As Bag = db.GetBag(bagId)
            For Each w As String In Split(wardIds, ",")
                ' CInt throws on an empty or non-numeric entry, and no handler here catches it.
                ' Unknown ward ids are skipped without error.
                Dim newWardId As Integer = CInt(w)
                Dim bagWard As Ward = db.Wards.Where(Function(wa) wa.WardID = newWardId).FirstOrDefault
                If Not IsNothing(bagWard) Then
                    currentBag.Wards.Add(bagWard)
                End If
                bagWard = Nothing
            Next

            ' All new links are saved in one call, and the refreshed ward list is returned as a
            ' partial.
            db.SaveChanges()

            ViewBag.bagID = bagId
            Return PartialView("WardsList", currentBag.Wards)

        End Using
    End Function

    '
    ' POST: /Bags/AddTypesToBag
    <HttpPostAttribute()>
    <ValidateAntiForgeryTokenAttribute()>
    Function AddTypesToBag(bagId As Integer, typeIds As String) As ActionResult
        ' This mirrors AddWardsToBag, but for prescription types and the TypesList partial.
        Using db As New ApplicationDbContext

            ' check permission
            If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "BAGS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            Dim currentBag As Bag = db.GetBag(bagId)
            For Each t As String In Split(typeIds, ",")
                ' Each entry must be numeric for CInt. Ids with no matching prescription type are
                ' skipped.
                Dim newTypeId As Integer = CInt(t)
                Dim foundType As PrescriptionType = db.PrescriptionTypes.Where(Function(a) a.PrescriptionTypeID = newTypeId).FirstOrDefault
                If Not IsNothing(foundType) Then
                    currentBag.PrescriptionTypes.Add(foundType)
                End If
                foundType = Nothing
            Next

            db.SaveChanges()

            ViewBag.bagID = bagId
            Return PartialView("TypesList", currentBag.PrescriptionTypes)

        End Using
    End Function

    ' POST: /Bags/AddTypesToBags
    <HttpPostAttribute()>
    <ValidateAntiForgeryTokenAttribute()>
    Function AddTypesToBags(bagIds As Integer(), typeDescription As String) As ActionResult
        ' The outer Try also covers the context and the permission check, so any exception becomes
        ' a JSON failure after being logged.
        Try
            Using db As New ApplicationDbContext

                ' check permission
                If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "BAGS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                ' Only TypeDescription changes on each bag. Ids with no bag are skipped, and all
                ' changes are saved together after the loop.
                For Each bagId As Integer In bagIds

                    Dim currentBag As Bag = db.GetBag(bagId)
                    If Not IsNothing(currentBag) Then
                        currentBag.TypeDescription = typeDescription
                    End If
                    currentBag = Nothing

                Next

                db.SaveChanges()

            End Using
            ' Success is reported for the whole batch, even if some ids matched no bag.
            Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)

        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
            Catch ignore As Exception
            End Try
            Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
        End Try
    End Function

    '
    ' POST: /Bags/RemoveTypeFromBag
    <HttpPostAttribute()>
    <ValidateAntiForgeryTokenAttribute()>
    Function RemoveTypeFromBag(bagId As Integer, typeId As Integer) As ActionResult
        ' The type link is removed only after the admin claim check. The updated type list is then
        ' returned for the page.
        Using db As New ApplicationDbContext

            ' check permission
            If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "BAGS").Select(Function(c) c.Value).FirstOrDefault <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            Dim currentBag As Bag = db.GetBag(bagId)
            ' When typeId is not linked, Find returns Nothing and the bag's types stay the same.
            currentBag.PrescriptionTypes.Remove(currentBag.PrescriptionTypes.Find(Function(a) a.PrescriptionTypeID = typeId))
            db.SaveChanges()

            ViewBag.bagID = bagId
            Return PartialView("TypesList", currentBag.PrescriptionTypes)

        End Using
    End Function

    ''' <summary>
    ''' Fills the type-description chooser from GetBagTypeDescriptions, the same source used for
    ''' ViewBag.typeslist in the create chooser.
    ''' </summary>
    Function GetTypeDescriptionsChooser() As PartialViewResult
        Using db As New ApplicationDbContext

            ' get list of defined type descriptions for this dispensary
            Dim typedescriptionslist = db.GetBagTypeDescriptions()
            Return PartialView("ChooseBagType", typedescriptionslist)
        End Using
    End Function

    Function GetBagFiltersFromIds(BagIds As String, UniqueID As String) As PartialViewResult

        Try

            ' Empty entries from the split are ignored below, so "3,,5," yields filters for bags 3
            ' and 5 only.
            Dim newList() As String = BagIds.Split(New Char() {","c})
            Dim bagFilterList As New List(Of BagFilter)
            For Each bgId In newList
                If bgId <> "" Then
                    ' A new context is opened for each id. An id with no bag adds Nothing to the
                    ' list, because FirstOrDefault finds no row.
                    Using db As New ApplicationDbContext
                        ' Only BagID and Description are read from the database, and each row is
                        ' then copied into a BagFilter.
                        bagFilterList.Add((From b In db.Bags Where b.BagID = bgId Select New With {.BagID = b.BagID, .Description = b.Description}).Select(Function(x) New BagFilter() With {.BagID = x.BagID, .BagDescription = x.Description}).FirstOrDefault)
                    End Using
                End If
            Next

            ' UniqueID goes to the view unchanged in ViewBag.
            ViewBag.UniqueID = UniqueID
            Return PartialView("BagFilterList", bagFilterList)

        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
            Catch ignore As Exception
            End Try
            ' On any error the exception is logged and the partial is rendered with no model.
            Return PartialView("BagFilterList")
        End Try
    End Function

End Class
End Namespace
