@ModelType Note
@Using Html.BeginForm("Edit", "Notes", FormMethod.Post)
    @Html.AntiForgeryToken()
    @Html.ValidationSummary(False, "", New With {.class = "text-danger"})
    @Html.HiddenFor(Function(m) m.NoteID)
    @<div class="form-group">@Html.LabelFor(Function(m) m.Text) @Html.TextAreaFor(Function(m) m.Text, New With {.class = "form-control", .rows = 3})
        <button type="button" class="btn btn-default btn-xs" data-url="/Notes/LoadNoteBuilder" data-method="GET" data-inputs="#Text" data-target="#noteBuilder">Note builder...</button></div>
    @<div id="noteBuilder"></div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.AbbreviatedText) @Html.TextBoxFor(Function(m) m.AbbreviatedText, New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.NoteType) @Html.DropDownListFor(Function(m) m.NoteType, CType(ViewBag.noteTypeList, IEnumerable(Of SelectListItem)), New With {.class = "form-control"})</div>
    @<div class="form-group"><label>Error activity</label> @Html.DropDownListFor(Function(m) m.ErrorActivityID, CType(ViewBag.activities, SelectList), "", New With {.class = "form-control"}) @Html.ValidationMessageFor(Function(m) m.ErrorActivityID)</div>
    @<div class="form-group"><label>Suspend duration</label> @Html.TextBoxFor(Function(m) m.SuspendDuration, New With {.class = "form-control"}) @Html.ValidationMessageFor(Function(m) m.SuspendDuration)</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.NoteMinPrescriptionDisplayStatus) @Html.EnumDropDownListFor(Function(m) m.NoteMinPrescriptionDisplayStatus, New With {.class = "form-control"})</div>
    @<div class="form-group"><label>Flag patient</label> @Html.EnumDropDownListFor(Function(m) m.FlagPatient, New With {.class = "form-control"})</div>
    @<div class="form-group"><label>Shown where</label> @Html.TextBoxFor(Function(m) m.ShowWhere, New With {.class = "form-control"})</div>
    @<div class="form-group"><label>Icon</label> <i id="noteIconPreview" class="fa fa-2x @Model.Icon" style="color:#@Model.IconColour"></i>
        @Html.HiddenFor(Function(m) m.Icon) @Html.HiddenFor(Function(m) m.IconColour)
        <button type="button" class="btn btn-default btn-xs" data-url="/Notes/LoadIconPicker?noteid=@Model.NoteID" data-method="GET" data-target="#iconPicker">Choose icon...</button></div>
    @<div id="iconPicker"></div>
    For Each f In {"DisplayOnLabel", "DisplayOnTicket", "HideOnResumption", "SendPatientTextMessage", "SendPatientEMailMessage", "SendWardTextMessage", "SendWardEMailMessage", "SendDispensaryTextMessage", "SendDispensaryEMailMessage"}
        @<div class="checkbox"><label>@Html.CheckBox(f) @Html.DisplayName(f)</label></div>
    Next
    @<h4>Job role permissions</h4>
    For i = 0 To Model.NoteRolePermissions.Count - 1
        Dim p = Model.NoteRolePermissions(i)
        @<div class="form-group">
            @Html.Hidden("NoteRolePermissions[" & i & "].NoteRolePermissionID", p.NoteRolePermissionID)
            @Html.Hidden("NoteRolePermissions[" & i & "].NoteID", p.NoteID)
            @Html.Hidden("NoteRolePermissions[" & i & "].JobRoleID", p.JobRoleID)
            <label>@(If(p.JobRole Is Nothing, p.JobRoleID.ToString(), p.JobRole.Description))</label>
            @Html.DropDownList("NoteRolePermissions[" & i & "].Permission", EnumHelper.GetSelectList(GetType(NoteRolePermission.NoteRolePermissions), p.Permission), New With {.class = "form-control"})
        </div>
    Next
    @<button type="submit" class="btn btn-primary">Save</button>
    If ViewBag.canDelete Then
        @<button type="button" class="btn btn-danger" data-url="/Notes/Delete" data-params='{"id":@Model.NoteID}' data-confirm="Delete this note?" data-clear="1">Delete</button>
    End If
End Using
