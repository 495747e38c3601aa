' Admin pages and JSON/partial endpoints for creating and deleting homepage tabs, allocating them
' to users or role templates, and choosing each user's default tab. Every action opens its own
' ApplicationDbContext for the request. All actions except Index and the search require the
' USERVIEWS claim to equal "ADMIN". Ids beginning with "TEMPLATE" stand for role templates; the
' code strips that prefix and reads the rest as a JobRoleID, so it can reach the ordinary users in
' that role. The allocate, remove and default actions end by rebuilding the TabUsersList partial
' for the same kind of user, template or ordinary, as the id they were given.
Imports System.Data.Entity
Imports System.Net
Imports System.Security.Claims
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports PTSModels

Namespace Controllers
''' <summary>
''' Authorize only demands a signed-in user; the ADMIN check is repeated inside each action that
''' changes or lists allocations.
''' </summary>
<Authorize>
Public Class HomepageTabsController
    Inherits System.Web.Mvc.Controller

    Function Index() As ActionResult
        Return View()
    End Function

    ''' <summary>
    ''' Returns the tabs matching q for the signed-in user's id. In VB a Nothing string compares
    ''' equal to "", so both a missing and an empty q return Nothing instead of running the search.
    ''' </summary>
    Function HomepagetabsSearch(q As String) As JsonResult
        Using dbPTS As New ApplicationDbContext
            If q <> "" Then
                Dim homepageTabs = dbPTS.SearchHomepageTabsForUser(User.Identity.GetUserId, q)
                ' AllowGet is needed because this JSON is served to GET requests.
                HomepagetabsSearch = Json(homepageTabs, JsonRequestBehavior.AllowGet)
            Else
                HomepagetabsSearch = Nothing
            End If
        End Using
    End Function

    Function AddHomepageTab(userId As String) As ActionResult
#Region "Add Homepage Tab"
        Using dbPTS As New ApplicationDbContext
            ' FirstOrDefault yields Nothing when the user has no USERVIEWS claim, and Nothing
            ' never equals "ADMIN", so such users get 403.
            Dim authCheck = CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "USERVIEWS").Select(Function(c) c.Value).FirstOrDefault
            If authCheck = "ADMIN" Then
                ' The description ends with the current number of tabs, so with 4 tabs already
                ' stored the new one is named from the two resource strings followed by "4". Two
                ' deletions can repeat a name, because the number is a count and not a unique id.
                Dim newTab As New HomepageTab With {.Description = My.Resources.DisplayResources._New & " " & My.Resources.DisplayResources.HomePageView & " " & dbPTS.HomepageTabs.Select(Function(h) h).Count.ToString,
                                                    .RefreshSeconds = 60,
                                                    .ShowPrescriptionIds = True,
                                                    .ShowProgressBar = HomepageTab.ProgressBarTypes.ActivityProgress,
                                                    .ShowRelatedBatches = False,
                                                    .TabStyle = HomepageTab.TabStyles.Standard}
                newTab.HomepageTabFilters = New List(Of PTSModels.HomepageTabFilter)
                ' Each new tab starts with one filter on Prescriptions.DispensaryId in group 1,
                ' not excluded, with the value "{DEFAULT}". The HomepageTabID copied here is read
                ' before SaveChanges; the link to the tab comes from adding the filter to the
                ' tab's collection.
                newTab.HomepageTabFilters.Add(New HomepageTabFilter With {.Exclude = False, .FieldToFilter = "DispensaryId", .FilterGroup = 1, .HomepageTabID = newTab.HomepageTabID, .TableToFilter = "Prescriptions", .Values = "{DEFAULT}"})
                dbPTS.HomepageTabs.Add(newTab)
                dbPTS.SaveChanges()
                ' Read after SaveChanges, so the returned id is the key the database assigned to
                ' the new tab.
                AddHomepageTab = Json(New With {.homepageTabId = newTab.HomepageTabID}, JsonRequestBehavior.AllowGet)
            Else
                AddHomepageTab = New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
        End Using
#End Region
    End Function

    <HttpPost>
    Function RemoveHomepageTab(userId As String, homepageTabId As Integer) As ActionResult
#Region "Remove Homepage Tab"
        Using dbPTS As New ApplicationDbContext
            Dim authCheck = CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "USERVIEWS").Select(Function(c) c.Value).FirstOrDefault
            If authCheck = "ADMIN" Then
                Dim tabToRemove = dbPTS.GetHomepageTab(homepageTabId)
                If Not IsNothing(tabToRemove) Then
                    ' A tab still present in any user's views is refused with 403, so deleting it
                    ' never leaves a user with a view that points nowhere.
                    If dbPTS.UserViews.Where(Function(u) u.HomepageTabID = homepageTabId).Count = 0 Then
                        If Not IsNothing(tabToRemove.HomepageTabFilters) AndAlso tabToRemove.HomepageTabFilters.Count > 0 Then
                            ' Counting down keeps the remaining indexes valid if marking an item
                            ' deleted takes it out of the collection.
                            For fx = tabToRemove.HomepageTabFilters.Count - 1 To 0 Step -1
                                dbPTS.Entry(tabToRemove.HomepageTabFilters(fx)).State = EntityState.Deleted
                            Next
                        End If
                        If Not IsNothing(tabToRemove.HomepageTabSorts) AndAlso tabToRemove.HomepageTabSorts.Count > 0 Then
                            For fx = tabToRemove.HomepageTabSorts.Count - 1 To 0 Step -1
                                dbPTS.Entry(tabToRemove.HomepageTabSorts(fx)).State = EntityState.Deleted
                            Next
                        End If

                        ' The filters, sorts and the tab are all marked deleted before one
                        ' SaveChanges, so they are written in a single save.
                        dbPTS.Entry(tabToRemove).State = EntityState.Deleted
                        dbPTS.SaveChanges()
                        RemoveHomepageTab = New HttpStatusCodeResult(HttpStatusCode.OK)
                    Else
                        RemoveHomepageTab = New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                    End If
                Else
                    RemoveHomepageTab = New HttpStatusCodeResult(HttpStatusCode.NotFound)
                End If
            Else
                RemoveHomepageTab = New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
        End Using
#End Region
    End Function

    Function GetUsersToAllocatePicker(tabId As Integer, pickRoles As Boolean) As ActionResult
#Region "Get Users To Allocate Picker"
        Using dbPTS As New ApplicationDbContext
            Dim authCheck = CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "USERVIEWS").Select(Function(c) c.Value).FirstOrDefault
            If authCheck = "ADMIN" Then
                ' A Nothing result from the helper is reported as 404. PickRoles tells the partial
                ' whether the entries are roles or users.
                Dim userKVPs = dbPTS.GetUsersToAllocateToTab(tabId, pickRoles)
                If Not IsNothing(userKVPs) Then
                    ViewBag.PickRoles = pickRoles
                    GetUsersToAllocatePicker = PartialView("UsersToAllocatePicker", userKVPs)
                Else
                    GetUsersToAllocatePicker = New HttpStatusCodeResult(HttpStatusCode.NotFound)
                End If
            Else
                GetUsersToAllocatePicker = New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
        End Using
#End Region
    End Function

    <HttpPost>
    Function AllocateUsersToTab(idList() As String, tabId As Integer, allocateToRoleUsers As Boolean, makeDefault As Boolean) As ActionResult
#Region "Allocate User To Tab"
        Using dbPTS As New ApplicationDbContext
            Dim authCheck = CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "USERVIEWS").Select(Function(c) c.Value).FirstOrDefault
            If authCheck = "ADMIN" Then
                Dim tabToDefault = dbPTS.GetHomepageTab(tabId)
                If Not IsNothing(tabToDefault) Then
                    ' Each id is handled separately and saved at the end of its own pass, so ids
                    ' processed before a failing one stay saved.
                    For Each userId In idList

                        Dim detailsToUpdate = dbPTS.GetUserDetails(userId, False)
                        If Not IsNothing(detailsToUpdate) Then
                            'Is this tab already in this users views?
                            If detailsToUpdate.UserViews.Where(Function(uv) uv.HomepageTabID = tabId).Count = 0 Then
                                'No, so add it
                                If makeDefault Then
                                    ' Clearing every existing default first keeps at most one
                                    ' default view per user when makeDefault is set.
                                    For Each userView In detailsToUpdate.UserViews
                                        userView.IsDefault = False
                                    Next
                                End If
                                ' TabIndex puts the new tab after the user's existing tabs of the
                                ' same style. With 2 standard tabs and 1 of another style, a new
                                ' standard tab gets 2 + 1 = 3. The count is taken before Add runs,
                                ' so the new view is not counted.
                                detailsToUpdate.UserViews.Add(New UserView With {.HomepageTabID = tabId, .IsDefault = makeDefault, .PTSUserID = detailsToUpdate.Id, .TabIndex = detailsToUpdate.UserViews.Where(Function(uv) uv.HomepageTab.TabStyle = tabToDefault.TabStyle).Count + 1})
                            End If
                        End If

                        ' Expects the id as "TEMPLATE" followed by a role number. If the number
                        ' cannot be parsed, or anything else in this block throws, the rest of
                        ' this block is skipped without an error, but changes already made to
                        ' tracked entities are still saved below.
                        If allocateToRoleUsers Then
                            Try
                                Dim roleId = CInt(userId.Replace("TEMPLATE", ""))
                                Dim usersInRole = (From r In dbPTS.Users Where r.JobRoleID = roleId).ToList
                                If Not IsNothing(usersInRole) AndAlso usersInRole.Count > 0 Then
                                    For Each roleUser In usersInRole
                                        ' Reusing detailsToUpdate is safe because every loaded
                                        ' user stays tracked by the same context, so the one
                                        ' SaveChanges below writes all of them.
                                        detailsToUpdate = dbPTS.GetUserDetails(roleUser.Id, False)
                                        'Is this tab already in this users views?
                                        If detailsToUpdate.UserViews.Where(Function(uv) uv.HomepageTabID = tabId).Count = 0 Then
                                            'No, so add it
                                            If makeDefault Then
                                                For Each userView In detailsToUpdate.UserViews
                                                    userView.IsDefault = False
                                                Next
                                            End If
                                            detailsToUpdate.UserViews.Add(New UserView With {.HomepageTabID = tabId, .IsDefault = makeDefault, .PTSUserID = roleUser.Id, .TabIndex = detailsToUpdate.UserViews.Where(Function(uv) uv.HomepageTab.TabStyle = tabToDefault.TabStyle).Count + 1})

                                        End If
                                    Next
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                        dbPTS.SaveChanges()
                    Next
                    ' Only the first id decides whether the returned list shows templates or
                    ' ordinary users, so idList must hold at least one id and should not mix the
                    ' two kinds.
                    Dim carryOn = idList(0).StartsWith("TEMPLATE")
                    ' Distinct on (Id, Name, IsDefault) collapses duplicate joins. A user holding
                    ' the tab both as default and as non-default would still appear twice.
                    Dim returnList = (From u In dbPTS.Users From t In u.UserViews Where u.IsTemplate = carryOn And t.HomepageTabID = tabId Select u.Id, u.Name, t.IsDefault Distinct).ToList
                    ViewBag.HomepageTabID = tabId
                    ' Each key packs the id and default flag, such as "TEMPLATE3:True", and
                    ' entries are ordered by display name.
                    AllocateUsersToTab = PartialView("TabUsersList", (From a In returnList Select New KeyValuePair(Of String, String)(a.Id & ":" & a.IsDefault, a.Name)).OrderBy(Function(a) a.Value).ToList)
                Else
                    AllocateUsersToTab = New HttpStatusCodeResult(HttpStatusCode.NotFound)
                End If
            Else
                AllocateUsersToTab = New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
        End Using
#End Region
    End Function

    <HttpPost>
    Function RemoveUserFromTab(userId As String, tabId As Integer, alsoRemoveFromUsers As Boolean) As ActionResult
#Region "Remove User From Tab"
        Using dbPTS As New ApplicationDbContext
            Dim authCheck = CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "USERVIEWS").Select(Function(c) c.Value).FirstOrDefault
            If authCheck = "ADMIN" Then
                ' Only a non-default view is removed, so a user's default tab cannot be taken away
                ' here. If no match is found, nothing is deleted and the list is still returned.
                Dim viewToRemove = dbPTS.UserViews.FirstOrDefault(Function(uv) uv.PTSUserID = userId And uv.HomepageTabID = tabId And uv.IsDefault = False)
                If Not IsNothing(viewToRemove) Then
                    dbPTS.Entry(viewToRemove).State = EntityState.Deleted
                    dbPTS.SaveChanges()
                End If
                Dim viewsForUsers As List(Of UserView)
                If alsoRemoveFromUsers Then
                    ' Needs userId as "TEMPLATE" plus a role number; any other value makes CInt
                    ' throw after the template's own view has already been saved as deleted.
                    Dim roleId = CInt(userId.Replace("TEMPLATE", ""))
                    ' Reaches every user whose JobRoleID matches and removes only their
                    ' non-default views of this tab, keeping the same default rule as above.
                    viewsForUsers = (From u In dbPTS.Users From uv In u.UserViews Where u.JobRoleID = roleId And uv.HomepageTabID = tabId And uv.IsDefault = False Select uv).ToList
                    If Not IsNothing(viewsForUsers) AndAlso viewsForUsers.Count > 0 Then
                        For Each viewToDelete In viewsForUsers
                            dbPTS.Entry(viewToDelete).State = EntityState.Deleted
                        Next
                        dbPTS.SaveChanges()
                    End If
                End If
                Dim carryOn = userId.StartsWith("TEMPLATE")
                Dim returnList = (From u In dbPTS.Users From t In u.UserViews Where u.IsTemplate = carryOn And t.HomepageTabID = tabId Select u.Id, u.Name, t.IsDefault Distinct).ToList
                ViewBag.HomepageTabID = tabId
                RemoveUserFromTab = PartialView("TabUsersList", (From a In returnList Select New KeyValuePair(Of String, String)(a.Id & ":" & a.IsDefault, a.Name)).OrderBy(Function(a) a.Value).ToList)
            Else
                RemoveUserFromTab = New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
        End Using
#End Region
    End Function

    Function MakeTabDefaultForUser(userId As String, tabId As Integer, alsoMakeDefaultForUsers As Boolean) As ActionResult
#Region "Make Tab Default For User"
        Using dbPTS As New ApplicationDbContext
            Dim authCheck = CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "USERVIEWS").Select(Function(c) c.Value).FirstOrDefault
            If authCheck = "ADMIN" Then
                Dim detailsToEdit = dbPTS.GetUserDetails(userId, False)
                If Not IsNothing(detailsToEdit) Then
                    ' Sets exactly this tab as default and every other view as non-default. For
                    ' views of tabs 3, 5 and 8 with tabId 5, only 5 becomes default; if the user
                    ' has no view of tabId, all three end up non-default.
                    For Each userView In detailsToEdit.UserViews
                        If userView.HomepageTabID = tabId Then
                            userView.IsDefault = True
                        Else
                            userView.IsDefault = False
                        End If
                    Next
                    dbPTS.SaveChanges()
                End If
                If alsoMakeDefaultForUsers Then
                    Dim roleId = CInt(userId.Replace("TEMPLATE", ""))
                    ' Only role users who already hold the tab are changed, so users in the role
                    ' without it keep their current default. A user listed more than once is
                    ' simply set again with the same result.
                    Dim usersToDefault = (From u In dbPTS.Users From uv In u.UserViews Where u.JobRoleID = roleId And uv.HomepageTabID = tabId Select u.Id).ToList
                    If Not IsNothing(usersToDefault) AndAlso usersToDefault.Count > 0 Then
                        For Each userToDefault In usersToDefault
                            detailsToEdit = dbPTS.GetUserDetails(userToDefault, False)
                            If Not IsNothing(detailsToEdit) Then
                                For Each userView In detailsToEdit.UserViews
                                    If userView.HomepageTabID = tabId Then
                                        userView.IsDefault = True
                                    Else
                                        userView.IsDefault = False
                                    End If
                                Next
                                dbPTS.SaveChanges()
                            End If
                        Next
                    End If
                End If
                ' Same list as the other allocation actions, keyed on whether userId is a template
                ' id.
                Dim carryOn = userId.StartsWith("TEMPLATE")
                Dim returnList = (From u In dbPTS.Users From t In u.UserViews Where u.IsTemplate = carryOn And t.HomepageTabID = tabId Select u.Id, u.Name, t.IsDefault Distinct).ToList
                ViewBag.HomepageTabID = tabId
                MakeTabDefaultForUser = PartialView("TabUsersList", (From a In returnList Select New KeyValuePair(Of String, String)(a.Id & ":" & a.IsDefault, a.Name)).OrderBy(Function(a) a.Value).ToList)
            Else
                MakeTabDefaultForUser = New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
        End Using
#End Region
    End Function

    <HttpPost>
    Function TabUsersList(tabId As Integer, pickRoles As Boolean) As PartialViewResult
#Region "Tab Users List Partial"
        Using dbPTS As New ApplicationDbContext
            Dim authCheck = CType(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "USERVIEWS").Select(Function(c) c.Value).FirstOrDefault
            ' The return type is PartialViewResult, so a non-admin is refused by throwing a 403
            ' HttpException instead of returning a status result.
            If authCheck <> "ADMIN" Then
                Throw New System.Web.HttpException(CInt(HttpStatusCode.Forbidden), "Forbidden")
            End If
            ' Here pickRoles selects template or ordinary users directly, instead of being
            ' inferred from an id prefix.
            Dim returnList = (From u In dbPTS.Users From t In u.UserViews Where u.IsTemplate = pickRoles And t.HomepageTabID = tabId Select u.Id, u.Name, t.IsDefault Distinct).ToList
            ViewBag.HomepageTabID = tabId
            TabUsersList = PartialView("TabUsersList", returnList.Select(Function(a) New KeyValuePair(Of String, String)(a.Id & ":" & a.IsDefault, a.Name)).OrderBy(Function(a) a.Value).ToList)
        End Using
#End Region
    End Function

    ''' <summary>
    ''' Marks a list as filters (0) or sorts (1), matching the HomepageTabFilters and
    ''' HomepageTabSorts collections a tab holds.
    ''' </summary>
    Enum filterListType
#Region "enum"
        [Filter] = 0
        [Sort] = 1
#End Region
    End Enum

End Class
End Namespace
