Option Explicit On
Imports System.Net
Imports System.Web.Mvc
Imports System.Security.Claims
Imports PTSModels
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework

Namespace Controllers
Public Class JobRolesController
    Inherits System.Web.Mvc.Controller

    ' GET: /JobRoles
    Function Index() As ActionResult
        Return View()
    End Function

    Function JobrolesSearch(q As String) As JsonResult
        Using db As New ApplicationDbContext()
            If q <> "" Then
                Dim j = db.SearchJobRolesForUser(User.Identity.GetUserId(), q)
                Return Json(j, JsonRequestBehavior.AllowGet)
            End If

            Return Nothing
        End Using
    End Function


    ''' <summary>
    ''' Edit an existing job role based on its id (passed as a parameter)
    ''' </summary>
    ''' <param name="id">The id of the jobrole to edit</param>
    ''' <returns>The jobrole edit view on success. Otherwise, a 400 BadRequest, 
    ''' or a 404 NotFound</returns>
    Function Edit(ByVal id As Integer?) As ActionResult
        If IsNothing(id) Then
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If
        Using db As New ApplicationDbContext()
            Dim role As JobRole = db.GetJobRole(CInt(id), True)
            If IsNothing(role) Then
                Return HttpNotFound()
            End If

            If db.Users.Count(Function(j) j.JobRoleID = id And j.IsTemplate = False) > 0 Then
                'deletes not allowed for role types that are being used
                ViewBag.canDelete = False
            Else
                'permanent deletes are possible for role types not being used - e.g. by deleting the template
                ViewBag.canDelete = True
            End If
            Return PartialView(role)
        End Using
    End Function


    ''' <summary>
    ''' Updates a jobRole specified as a parameter
    ''' </summary>
    ''' <param name="jobrole">The jobrole to update</param>
    ''' <returns>The jobrole edit view on success. Otherwise, a 400 BadRequest, 
    ''' or a 404 NotFound</returns>
    <HttpPost()> _
    <ValidateAntiForgeryToken()> _
    Function Edit(ByVal jobrole As JobRole) As ActionResult
        Using db As New ApplicationDbContext()
            If (TryCast(User.Identity, ClaimsIdentity)).Claims.Where(Function(c) c.Type = "JOBROLES").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            If ModelState.IsValid Then
                Try
                    db.Entry(jobrole).State = EntityState.Modified

                    'update all templated users
                    Dim templateProfile As PTSUser = db.GetUserDetails("TEMPLATE" & jobrole.JobRoleID.ToString, False)
                    If Not IsNothing(templateProfile) Then
                        templateProfile.Name = jobrole.Description
                        'update any of the claims for the user that come from the jobrole
                        For Each saveClaim In templateProfile.Claims
                            Dim passedClaim = jobrole.Claims.FirstOrDefault(Function(c) c.ClaimType = saveClaim.ClaimType)
                            If Not IsNothing(passedClaim) Then
                                saveClaim.ClaimValue = passedClaim.ClaimValue
                                db.Entry(saveClaim).State = EntityState.Modified
                            End If
                        Next
                    End If

                    'save any noterolepermission changes
                    If Not IsNothing(jobrole.NoteRolePermissions) Then
                        For Each nrp In jobrole.NoteRolePermissions
                            db.Entry(nrp).State = EntityState.Modified
                        Next
                    End If

                    'save any prescriptiontyperolepermission changes
                    If Not IsNothing(jobrole.PrescriptionTypeRolePermissions) Then
                        For Each jrp In jobrole.PrescriptionTypeRolePermissions
                            db.Entry(jrp).State = EntityState.Modified
                        Next
                    End If

                    db.SaveChanges()
                Catch ex As Exception
                    ModelState.AddModelError("Error", ex.Message)
                    If db.Users.Count(Function(j) j.JobRoleID = jobrole.JobRoleID And j.IsTemplate = False) > 0 Then
                        'deletes not allowed for role types that are being used
                        ViewBag.canDelete = False
                    Else
                        'permanent deletes are possible for role types not being used - e.g. by deleting the template
                        ViewBag.canDelete = True
                    End If
                    Return PartialView(jobrole)
                End Try
                Return Json(New With {.success = True}, JsonRequestBehavior.AllowGet)
            End If

            If db.Users.Count(Function(j) j.JobRoleID = jobrole.JobRoleID And j.IsTemplate = False) > 0 Then
                'deletes not allowed for role types that are being used
                ViewBag.canDelete = False
            Else
                'permanent deletes are possible for role types not being used - e.g. by deleting the template
                ViewBag.canDelete = True
            End If
            Return PartialView(jobrole)
        End Using
    End Function

    ''' <summary>
    ''' Create a new jobRole by copying elements from a template jobrole with the id indicated
    ''' </summary>
    ''' <param name="roleTemplateId">The id of the jobrole to copy from when creating the new</param>
    ''' <returns>The jobrole edit view for the new jobrole on success. Otherwise, returns a 400 BadRequest.</returns>
    Function Create(roleTemplateId As Integer) As ActionResult
        Using db As New ApplicationDbContext()
            If (TryCast(User.Identity, ClaimsIdentity)).Claims.Where(Function(c) c.Type = "JOBROLES").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            Dim roleTemplate As JobRole = db.GetJobRole(roleTemplateId, False)
            Dim roleTemplateProfile = db.GetUserDetails("TEMPLATE" & roleTemplateId.ToString, False)

            If IsNothing(roleTemplate) Or IsNothing(roleTemplateProfile) Then
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(New Exception("Invalid role template id passed"))
                Catch ex As Exception
                    'don't care if this exception is thrown
                End Try
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End If

            Dim newRole As New JobRole With {
                .Description = String.Concat(My.Resources.DisplayResources._New, " ", My.Resources.DisplayResources.JobRole)
            }

            Dim tx = db.Database.BeginTransaction()
            Try
                'add the job role
                db.JobRoles.Add(newRole)
                db.SaveChanges()

                'copy prescriptiontyperolepermissions from template to new role
                For Each prp In db.PrescriptionTypeRolePermissions.Where(Function(jp) jp.JobRoleID = roleTemplateId).ToList
                    db.PrescriptionTypeRolePermissions.Add(New PrescriptionTypeRolePermission With {
                        .JobRoleID = newRole.JobRoleID,
                        .Permission = prp.Permission,
                        .PrescriptionTypeID = prp.PrescriptionTypeID
                    })
                Next

                'copy noterolepermissions from template to new role
                For Each nrp In db.NoteRolePermissions.Where(Function(jp) jp.JobRoleID = roleTemplateId).ToList
                    db.NoteRolePermissions.Add(New NoteRolePermission With {
                        .JobRoleID = newRole.JobRoleID,
                        .Permission = nrp.Permission,
                        .NoteID = nrp.NoteID
                    })
                Next
                db.SaveChanges()

                'now make a corresponding template user for the role
                Dim templateProfile = New PTSUser With {
                    .IsTemplate = True,
                    .JobRoleID = newRole.JobRoleID,
                    .Name = newRole.Description,
                    .ReceiveDispensaryNotifications = False,
                    .TemplateUsedOnCreation = newRole.JobRoleID,
                    .UserName = "TEMPLATE" & newRole.JobRoleID.ToString,
                    .Id = "TEMPLATE" & newRole.JobRoleID.ToString
                }

                'copy over view information from the passed in template and add to the model
                For Each templateView In roleTemplateProfile.UserViews
                    Dim modelView As New UserView
                    modelView.PTSUserID = "TEMPLATE" & newRole.JobRoleID.ToString
                    modelView.IsDefault = templateView.IsDefault
                    modelView.HomepageTabID = templateView.HomepageTabID
                    modelView.TabIndex = templateView.TabIndex
                    templateProfile.UserViews.Add(modelView)
                Next

                'copy tab settings over from the passed in template and add to actual profile
                For Each templateClaim In roleTemplateProfile.Claims
                    templateProfile.Claims.Add(New IdentityUserClaim With {
                        .ClaimType = templateClaim.ClaimType,
                        .ClaimValue = templateClaim.ClaimValue,
                        .UserId = templateProfile.Id
                    })
                Next

                'add to the database
                db.Users.Add(templateProfile)
                db.SaveChanges()
                tx.Commit()

                newRole = db.GetJobRole(newRole.JobRoleID, True)
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Catch exc As Exception
                    'don't care if this exception is thrown
                End Try
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            Finally
                tx.Dispose()
            End Try

            ViewBag.canDelete = True
            Return PartialView("Edit", newRole)
        End Using
    End Function

    ''' <summary>
    ''' Update the associated user list of users with the tab setting and permission settings of the template
    ''' </summary>
    ''' <param name="userIds">An array of strings containing the userids whose permissions and/or tabsettings should be updated based on those
    ''' assigned in their jobrole</param>
    ''' <param name="updateViews">A flag indicating whether views should be updated</param>
    ''' <param name="updatePermissions">A flag indicating whether permissions should be updated</param>
    ''' <returns>A 403 Forbidden if not an administrator, or a json object indicating success/error</returns>
    <HttpPost()> _
    <ValidateAntiForgeryToken()> _
    Function ReapplyRoles(ByVal userIds() As String, ByVal updateViews As Boolean, ByVal updatePermissions As Boolean) As ActionResult
        Dim uc As New UsersController

        If (TryCast(User.Identity, ClaimsIdentity)).Claims.Where(Function(c) c.Type = "JOBROLES").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
            Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
        End If

        Try
            If updateViews Then uc.ResetHomepageTabs(userIds, 0)
            If updatePermissions Then uc.ResetPermissions(userIds, 0)
            Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            Catch exc As Exception
                'don't care if this exception is thrown
            End Try
            Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
        End Try
    End Function

    ''' <summary>
    ''' Resets permissions and/or tab settings on users with jobroles ids that correspond to the array of role template ids passed
    ''' </summary>
    ''' <param name="roleTemplateId">The jobrole id whose permissions and tabsettings should be used for updating the jobroles</param>
    ''' <param name="updateViews">A flag indicating whether  tabsettings should be reset</param>
    ''' <param name="updatePermissions">A flag indicating whether permissions should be reset</param>
    ''' <param name="roleTemplateIdsToUpdate">An array containing jobrole ids whose views/permissions will be reset to
    ''' match the views/permissions of the jobrole id passed as roleTemplateId</param>
    ''' <returns>A 403 Forbidden if not an administrator, or a json object indicating success/error</returns>
    <HttpPost()> _
    <ValidateAntiForgeryToken()> _
    Function ResetRoles(ByVal roleTemplateId As Integer, ByVal updateViews As Boolean, ByVal updatePermissions As Boolean, ByVal roleTemplateIdsToUpdate() As Integer) As ActionResult
        Using db As New ApplicationDbContext()

            If (TryCast(User.Identity, ClaimsIdentity)).Claims.Where(Function(c) c.Type = "JOBROLES").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            Dim roleTemplate As JobRole = db.GetJobRole(roleTemplateId, False)
            Dim roleTemplateProfile = db.GetUserDetails("TEMPLATE" & roleTemplateId.ToString, False)

            If IsNothing(roleTemplate) Or IsNothing(roleTemplateProfile) Then
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(New Exception("Invalid role template id passed"))
                Catch ex As Exception
                    'don't care if this exception is thrown
                End Try
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End If

            For Each roleId In roleTemplateIdsToUpdate

                Dim roleProfile = db.GetUserDetails("TEMPLATE" & roleId.ToString, False)

                Try
                    If updateViews Then
                        'remove the current views
                        For i = roleProfile.UserViews.Count - 1 To 0 Step -1
                            Dim uview = roleProfile.UserViews(i)
                            db.Entry(uview).State = EntityState.Deleted
                        Next

                        'copy over view information from the passed in one and add to the model
                        For Each templateView In roleTemplateProfile.UserViews
                            Dim modelView As New UserView With {
                                .IsDefault = templateView.IsDefault,
                                .PTSUserID = "TEMPLATE" & roleId.ToString,
                                .TabIndex = templateView.TabIndex,
                                .HomepageTabID = templateView.HomepageTabID
                            }
                            roleProfile.UserViews.Add(modelView)
                        Next
                    End If

                    If updatePermissions Then
                        For Each templateClaim In roleTemplateProfile.Claims
                            Dim actualClaim = roleProfile.Claims.FirstOrDefault(Function(cl) cl.ClaimType = templateClaim.ClaimType)
                            If Not IsNothing(actualClaim) Then
                                actualClaim.ClaimValue = templateClaim.ClaimValue
                            End If
                        Next
                    End If

                    db.SaveChanges()
                Catch ex As Exception
                    Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
                End Try
            Next

            Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
        End Using
    End Function

    ''' <summary>
    ''' Deletes a profile with a specified id (passed as a parameter)
    ''' </summary>
    ''' <param name="id">The id of the jobrole to delete</param>
    ''' <returns>A json object indicating success/error</returns>
    <HttpPost()>
    <ActionName("Delete")>
    Function DeleteConfirmed(ByVal id As Long) As ActionResult
        Using db As New ApplicationDbContext()
            If (TryCast(User.Identity, ClaimsIdentity)).Claims.Where(Function(c) c.Type = "JOBROLES").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            Dim role As JobRole = db.GetJobRole(CInt(id), False)
            Try
                'delete the template profile for the job role
                Dim templateProfile As PTSUser = db.GetUserDetails("TEMPLATE" & id.ToString, False)

                'delete all UserView records
                For i = templateProfile.UserViews.Count - 1 To 0 Step -1
                    db.UserViews.Remove(templateProfile.UserViews(i))
                Next

                'delete all UserDispensary records
                For i = templateProfile.UserDispensaries.Count - 1 To 0 Step -1
                    db.UserDispensaries.Remove(templateProfile.UserDispensaries(i))
                Next

                'delete all the PrescriptionTypeRolePermission records
                Dim prescriptionTypeRolePermissionsToDelete = db.PrescriptionTypeRolePermissions.Where(Function(p) p.JobRoleID = id).ToList()
                For i = prescriptionTypeRolePermissionsToDelete.Count - 1 To 0 Step -1
                    db.Entry(prescriptionTypeRolePermissionsToDelete(i)).State = EntityState.Deleted
                Next

                'delete the note role permissions
                Dim noteRolePermissionToDelete = db.NoteRolePermissions.Where(Function(p) p.JobRoleID = id).ToList()
                For i = noteRolePermissionToDelete.Count - 1 To 0 Step -1
                    db.Entry(noteRolePermissionToDelete(i)).State = EntityState.Deleted
                Next

                'delete the profile
                db.Users.Remove(templateProfile)

                'and delete the jobrole itself
                db.JobRoles.Remove(role)
                db.SaveChanges()

                Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Catch exc As Exception
                    'don't care if this exception is thrown
                End Try
                Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
            End Try
        End Using

    End Function


    ''' <summary>
    ''' Add an activity to a specified jobrole
    ''' </summary>
    ''' <param name="jobRoleId">The id of the jobrole to add the activities to</param>
    ''' <param name="activityIds">A comma separated list of activityids to add to the jobrole</param>
    ''' <returns>A partial view containing all of the activities after adding new ones, or a 403 Forbidden if not an administrator</returns>
    Function AddActivitiesToJobrole(ByVal jobRoleId As Integer, ByVal activityIds As String) As ActionResult
        Using db As New ApplicationDbContext()
            If (TryCast(User.Identity, ClaimsIdentity)).Claims.Where(Function(c) c.Type = "JOBROLES").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            Dim role = db.GetJobRole(jobRoleId, False)
            Try
                For Each actid As Integer In Split(activityIds, ",")
                    Dim act As Activity = db.Activities.Where(Function(ac) ac.ActivityID = actid).FirstOrDefault()
                    If Not IsNothing(act) Then
                        role.Activities.Add(act)
                    End If
                Next

                db.SaveChanges()

                'null out the jobrole object
                role = Nothing

                'now return the refreshed list of activities
                role = db.GetJobRole(jobRoleId, True)
                ViewBag.jobRoleId = jobRoleId
                Return PartialView("ActivitiesList", role.Activities.ToList)

            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Catch exc As Exception
                    'don't care if this exception is thrown
                End Try
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Removes an activity from a specified jobrole
    ''' </summary>
    ''' <param name="jobRoleId">The id of the jobrole that should have an activity removed</param>
    ''' <param name="activityId">The id of the activity to be removed from the job role</param>
    ''' <returns>A partial view containing the remaining activities for the jobrole after removal, or a 403 Forbidden 
    ''' if not an administrator
    ''' </returns>
    Function RemoveActivityFromJobRole(ByVal jobRoleId As Integer, ByVal activityId As Integer) As ActionResult
        Using db As New ApplicationDbContext()
            If (TryCast(User.Identity, ClaimsIdentity)).Claims.Where(Function(c) c.Type = "JOBROLES").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            Dim role As JobRole = db.GetJobRole(jobRoleId, False)

            Try
                If Not IsNothing(role) Then
                    'now remove it via a lambda 
                    Try
                        role.Activities.Remove(role.Activities.Find(Function(a) a.ActivityID = activityId))
                        db.SaveChanges()
                    Catch ex As Exception
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    End Try
                Else
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If

                'return the refreshed list of activities
                role = db.GetJobRole(jobRoleId, True)
                ViewBag.jobRoleId = jobRoleId
                Return PartialView("ActivitiesList", role.Activities.ToList)
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Catch exc As Exception
                    'don't care if this exception is thrown
                End Try

                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Retrieve a chooser that has a selectable list of the remaining activities not assigned to a jobrole identified by a parameter
    ''' </summary>
    ''' <param name="jobRoleId">The id of the jobrole to retrieve remaining activities for</param>
    ''' <returns>A partial view containing the remaining activities for the jobrole</returns>
    Function GetActivitiesChooser(jobRoleId As Integer) As PartialViewResult
        Using db As New ApplicationDbContext()
            'get a list of the remaining activities for the jobrole
            Dim activities = db.getRemainingActivitiesForJobRole(jobRoleId)

            Return PartialView("ChooseActivitiesList", activities)
        End Using
    End Function

    ''' <summary>
    ''' Retrieves a selectable list of all the jobroles
    ''' </summary>
    ''' <param name="showResetPanel">A flag indicating whether to show a panel for resetting permissions/homepage views</param>
    ''' <param name="excludeIds">A comma separated list of IDs to exclude from the chooser</param>
    ''' <returns>A partial view containing the selectable list of jobroles</returns>
    Function GetJobRolesChooser(Optional ByVal showResetPanel As Boolean = False, Optional ByVal excludeIds As String = Nothing) As PartialViewResult
        Using db As New ApplicationDbContext()
            'get a list of all jobroles
            Dim roles As List(Of JobRole)
            If Not IsNothing(excludeIds) Then
                'convert the comma separated list of excludeids to an array of id
                Dim ids() = excludeIds.Split(","c)
                Dim exIds() As Integer = Array.ConvertAll(ids, Function(str) Integer.Parse(str))
                roles = db.GetJobRoles(exIds)
            Else
                roles = db.GetJobRoles(Nothing)
            End If

            ViewBag.showResetPanel = showResetPanel
            Return PartialView("ChooseJobRolesList", roles)
        End Using
    End Function

    ''' <summary>
    ''' Retrieves a selectable list of all users with jobroleids that correspond to the comma separated string passed as a parameter
    ''' </summary>
    ''' <param name="roleIds">A comma separated list of the jobrole ids to retrieve users for</param>
    ''' <returns>A partial view containing the list of matching users</returns>
    Function GetUsersChooser(roleIds As String) As PartialViewResult
        Using db As New ApplicationDbContext()
            Dim ids = roleIds.Split(","c)
            Dim users = db.GetUsersListForUser(User.Identity.GetUserId(), False).Where(Function(a) ids.Contains(CStr(a.JobRoleID)) And Not a.UserName.Contains("TEMPLATE"))

            Return PartialView("ChooseUsersList", users)
        End Using
    End Function

    ''' <summary>
    ''' Retrieves a view showing the AD mapping settings. These settings consist of two parts: (1) A definition of the
    ''' PTS group name (or PTS LDAP path) which correspond to the group name defined in active directory; (2) A list
    ''' of jobroles to which the PTS group should be associated. Every PTS group was initialized
    ''' with a 'core' name which should be found in the domain active directory. At login time, and afterward, a group
    ''' that a user belongs to in AD is checked to see if it is a 'PTSgroupname'. If it is, the application looks up
    ''' the list of jobroles linked to that group (in the PTSActiveDirectoryToJobRoleMap table) and assigns those jobroles
    ''' to the user in their profile (in the PTSUserJobRole table)
    ''' </summary>
    ''' <returns>The view with the list of PTSActiveDirectoryToJobRole maps and possible ward and dispensary settings</returns>
    Function EditAD() As PartialViewResult
        Using db As New ApplicationDbContext()
            'get a list of dispensaries, wards
            Dim dispensaries = db.GetDispensaryListForUser(User.Identity.GetUserId).OrderBy(Function(o) o.Description).ToList
            Dim wards = db.GetWardListForUser(User.Identity.GetUserId, False).OrderBy(Function(o) o.Description).ToList
            Dim roles = db.GetJobRoles(Nothing).OrderBy(Function(o) o.Description).ToList

            'set the SelectLists
            ViewBag.dispensaries = New MultiSelectList(dispensaries, "DispensaryID", "Description")
            ViewBag.wards = New MultiSelectList(wards, "WardID", "Description")
            ViewBag.jobroles = New SelectList(roles, "JobRoleID", "Description")

            Return PartialView("ADMappingList", db.GetPTSActiveDirectoryToJobRoleMaps.OrderBy(Function(p) p.Priority).ToList)
        End Using
    End Function

    ''' <summary>
    ''' Updates a PTSActiveDirectoryToJobRoleMap based on a passed in PTSActiveDirectoryToJobRoleMap object
    ''' </summary>
    ''' <param name="map">The PTSActiveDirectoryToJobRomeMap with the updated information</param>
    ''' <returns>A 200 OK, or a 400 BadRequest if the map with the corresponding id being edited cannot be found</returns>
    <HttpPost()>
    Function UpdateAD(ByVal map As PTSActiveDirectoryToJobRoleMap) As ActionResult
        Using db As New ApplicationDbContext()
            If (TryCast(User.Identity, ClaimsIdentity)).Claims.Where(Function(c) c.Type = "JOBROLES").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            Dim curMap As PTSActiveDirectoryToJobRoleMap = db.GetPTSActiveDirectoryToJobRoleMap(map.PTSActiveDirectoryToJobRoleMapID)
            Dim previousPriority As Integer = -1
            If Not IsNothing(curMap) Then
                With curMap
                    previousPriority = .Priority
                    .JobRoleID = map.JobRoleID
                    .Priority = map.Priority
                    .WardOrDispensaryIds = map.WardOrDispensaryIds
                    .DefaultWardOrDispensaryID = map.DefaultWardOrDispensaryID
                    .ADPrincipleName = map.ADPrincipleName
                    db.Entry(curMap).State = EntityState.Modified
                    db.SaveChanges()

                    'check if the priority of this group has changed - if it has, see if there is another group with the same
                    'priority that it can take the place of
                    If previousPriority <> -1 AndAlso previousPriority <> map.Priority Then
                        Dim conflictMap As PTSActiveDirectoryToJobRoleMap = db.PTSActiveDirectoryToJobRoleMaps.FirstOrDefault(Function(m) m.PTSActiveDirectoryToJobRoleMapID <> map.PTSActiveDirectoryToJobRoleMapID And m.Priority = map.Priority)

                        If Not IsNothing(conflictMap) Then
                            conflictMap.Priority = previousPriority
                            db.Entry(conflictMap).State = EntityState.Modified
                            db.SaveChanges()
                        End If
                    End If

                    Return New HttpStatusCodeResult(HttpStatusCode.OK)
                End With
            End If

            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End Using
    End Function

    ''' <summary>
    ''' Removes a PTSActiveDirectoryToJob role map
    ''' </summary>
    ''' <param name="mapId">The ID of the ActiveDirectory Mapping to delete</param>
    ''' <returns>A 200 HttpStatusCodeResult in the case of success. Otherwise, returns a 400 
    ''' BadRequest if the map specified cannot be found</returns>
    <HttpPost()>
    Function DeleteAD(ByVal mapId As Integer) As ActionResult
        Using db As New ApplicationDbContext()
            If (TryCast(User.Identity, ClaimsIdentity)).Claims.Where(Function(c) c.Type = "JOBROLES").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            Dim delMap As PTSActiveDirectoryToJobRoleMap = db.GetPTSActiveDirectoryToJobRoleMap(mapId)
            If Not IsNothing(delMap) Then
                db.Entry(delMap).State = EntityState.Deleted
                db.SaveChanges()
                Return New HttpStatusCodeResult(HttpStatusCode.OK)
            End If

            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End Using
    End Function

    ''' <summary>
    ''' Adds a new PTSActiveDirectoryToJobRoleMap object
    ''' </summary>
    ''' <param name="map">The PTSActiveDirectoryToJobRoleMap object to add</param>
    ''' <returns>A 200 OK if successfully defined. If the new mapping is not unique, returns a 409 Conflict.</returns>
    <HttpPost()>
    Function AddAD(ByVal map As PTSActiveDirectoryToJobRoleMap) As ActionResult
        Using db As New ApplicationDbContext
            If (TryCast(User.Identity, ClaimsIdentity)).Claims.Where(Function(c) c.Type = "JOBROLES").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If
            Try
                If db.PTSActiveDirectoryToJobRoleMaps.Where(Function(m) m.ADPrincipleName = map.ADPrincipleName).Count > 0 Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Conflict)
                End If

                'Next reset the priorities of everything with a defined priority to the value of the new priority or lower
                'so there are no 'gaps' - priorities have to be sequential in order to relate them to role membership,
                'e.g. Nurses are a part of HCP or Lab staff. Setting Nurse's priority to the same as HCP or lab staff
                'would take them out of being a nurse, and also could thus update their scope of practice, role, etc.
                Dim conflictMap As PTSActiveDirectoryToJobRoleMap = db.PTSActiveDirectoryToJobRoleMaps.FirstOrDefault(Function(m) m.Priority = map.Priority)
                If Not IsNothing(conflictMap) Then
                    conflictMap.Priority = db.PTSActiveDirectoryToJobRoleMaps.Select(Function(m) m.Priority).Max() + 1
                    db.Entry(conflictMap).State = EntityState.Modified
                End If

                db.PTSActiveDirectoryToJobRoleMaps.Add(map)
                db.SaveChanges()
                Return New HttpStatusCodeResult(HttpStatusCode.OK)
            Catch ex As Exception
                'some type of exception occurred
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End Try

        End Using
    End Function

    ''' <summary>
    ''' Gets a json list of wards or dispensaries for the associated jobrole template id passed as a parameter
    ''' </summary>
    ''' <param name="jobRoleId">The id of the jobrole to make the list for</param>
    ''' <returns>Returns a json object for dispensary list (if the jobrole has ward type 'dispensaries') or a
    ''' ward list (if the jobrole has ward type 'wards')</returns>
    <HttpGet()>
    Function GetWardOrDispensaryListFromJobRole(ByVal jobRoleId As Integer) As ActionResult
        Using db As New ApplicationDbContext()
            'first see if this jobrole has a list of dispensaries
            Dim templateProfile As PTSUser = db.GetUserDetails("TEMPLATE" & jobRoleId.ToString, False)

            If Not IsNothing(templateProfile) Then
                If db.GetUserClaimValue(templateProfile, "DISPENSARYSTAFF") = "True" Then
                    'make a list of dispensaries
                    Dim dispensaries = db.GetDispensaryListForUser(User.Identity.GetUserId()).OrderBy(Function(o) o.Description).ToList
                    Return Json(dispensaries.Select(Function(l) l).Select(Function(a) New With {.id = a.DispensaryID, .description = a.Description}), JsonRequestBehavior.AllowGet)
                End If

                'otherwise make a list of the wards
                Dim wards = db.GetWardListForUser(User.Identity.GetUserId(), False).OrderBy(Function(o) o.Description).ToList
                Return Json(wards.Select(Function(l) l).Select(Function(a) New With {.id = a.WardID, .description = a.Description}), JsonRequestBehavior.AllowGet)
            End If
        End Using

        Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
    End Function


End Class
End Namespace
