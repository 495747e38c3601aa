@ModelType List(Of JobRole)
@For Each r In Model
    If ViewBag.showResetPanel Then
        @<div class="checkbox"><label><input type="checkbox" name="roleTemplateIdsToUpdate" value="@r.JobRoleID" /> @r.Description</label></div>
    Else
        @<div class="radio"><label><input type="radio" name="roleTemplateId" value="@r.JobRoleID" /> @r.Description</label></div>
    End If
Next
@If ViewBag.showResetPanel Then
    @<label class="checkbox-inline">@Html.CheckBox("updateViews") Homepage tabs</label>
    @<label class="checkbox-inline">@Html.CheckBox("updatePermissions") Permissions</label>
End If
