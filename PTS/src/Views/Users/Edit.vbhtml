@ModelType PTSUser
@Code
    Dim claims = Model.Claims.OrderBy(Function(c) c.ClaimType).ToList
    Dim canDelete As Boolean = ViewBag.candelete AndAlso ViewBag.currentUserId <> Model.Id
    Dim own As Boolean = ViewBag.currentUserId = Model.Id
    Dim staff As Boolean = ViewBag.DispensaryStaff = "True"
End Code
<div data-args='{"userId":"@Model.Id","userIds":["@Model.Id"]}'>
    <h3>@Model.Name <small>@Model.UserName</small></h3>
    @Using Html.BeginForm("Edit", "Users", FormMethod.Post, New With {.class = "admin-form"})
        @Html.AntiForgeryToken()
        @Html.ValidationSummary()
        @For Each f In {"Id", "PasswordHash", "SecurityStamp", "EmailConfirmed", "PhoneNumberConfirmed", "LockoutEndDateUtc", "AccessFailedCount", "PasswordDate", "IsTemplate", "TemplateUsedOnCreation", "PTSActiveDirectoryToJobRoleMapID"}
            @Html.Hidden(f)
        Next
        @For Each f In {"Name", "UserName", "Email", "PhoneNumber", "ProfRegNo", "EPrescribingID"}
            @<div class="form-group">@Html.Label(f) @Html.TextBox(f, Nothing, New With {.class = "form-control"})</div>
        Next
        @<p><a href="@Url.Action("CheckProfRegNo", New With {.PTSUserId = Model.Id, .CurrentProfRegNo = Model.ProfRegNo})" target="_blank">Check the registration number</a></p>
        @<div class="form-group">@Html.LabelFor(Function(m) m.JobRoleID) @Html.DropDownListFor(Function(m) m.JobRoleID, DirectCast(ViewBag.jobroles, SelectList), New With {.class = "form-control"})</div>
        @<div class="form-group">@Html.LabelFor(Function(m) m.DefaultBookinPrinterID) @Html.DropDownListFor(Function(m) m.DefaultBookinPrinterID, DirectCast(ViewBag.printers, SelectList), "", New With {.class = "form-control"})</div>
        @<div class="form-group">@Html.LabelFor(Function(m) m.DefaultBookinPrescriptionTypeID) @Html.DropDownListFor(Function(m) m.DefaultBookinPrescriptionTypeID, DirectCast(ViewBag.types, SelectList), "", New With {.class = "form-control"})</div>
        @<div class="form-group">@Html.LabelFor(Function(m) m.DefaultBookinWardID) @Html.DropDownListFor(Function(m) m.DefaultBookinWardID, DirectCast(ViewBag.wards, SelectList), "", New With {.class = "form-control"})</div>
        @For Each f In {"ReceiveDispensaryNotifications", "TwoFactorEnabled", "LockoutEnabled"}
            @<div class="checkbox"><label>@Html.CheckBox(f) @Html.DisplayName(f)</label></div>
        Next
        @<table class="table table-condensed">
            @For i = 0 To claims.Count - 1
                @<tr><td>@claims(i).ClaimType
                    <input type="hidden" name="Claims[@i].Id" value="@claims(i).Id" /><input type="hidden" name="Claims[@i].UserId" value="@claims(i).UserId" />
                    <input type="hidden" name="Claims[@i].ClaimType" value="@claims(i).ClaimType" /></td>
                    <td><input name="Claims[@i].ClaimValue" value="@claims(i).ClaimValue" class="form-control input-sm" /></td></tr>
            Next
        </table>
        @<button type="submit" class="btn btn-primary">Save</button>
        @<button class="btn btn-default" data-post="@Url.Action("DuplicateUser", New With {.userId = Model.Id})">Duplicate</button>
        @<button class="btn btn-default" data-get="@Url.Action("GetPasswordReset", New With {.confirmCurrent = own})" data-target="#userChooser">Password</button>
        @<button class="btn btn-default" data-get="@Url.Action("GetUserTemplateChooser", New With {.isReset = True})" data-target="#userChooser">Reset to a role</button>
        @<button class="btn btn-default" data-get="@Url.Action("GetUserRegistration", New With {.userIDs = Model.Id})">Registration</button>
        @If canDelete Then
            @<button class="btn btn-danger" data-post="@Url.Action("Delete")" data-args='{"id":"@Model.Id"}' data-confirm="Delete this user?" data-then="none">Delete</button>
        End If
    End Using
    <div id="userChooser"></div>
    @If staff Then
        @<h4>Dispensaries <button class="btn btn-link" data-get="@Url.Action("GetUserDispensariesChooser", New With {.userId = Model.Id})" data-target="#userChooser">add</button></h4>
        @<div id="userDispensaries">@Html.Partial("UserDispensariesList", If(Model.UserDispensaries, New List(Of UserDispensary)))</div>
    End If
    <h4>Wards <button class="btn btn-link" data-get="@Url.Action("GetUserWardsChooser", New With {.userId = Model.Id})" data-target="#userChooser">add</button></h4>
    <div id="userWards">@Html.Partial("UserWardsList", If(Model.UserWards, New List(Of UserWard)))</div>
    <h4>Windows logons</h4>
    <div class="admin-pick form-inline"><input name="username" class="form-control" placeholder="DOMAIN\name" />
        <button class="btn btn-default" data-post="@Url.Action("GetSid")" data-next="@Url.Action("AddLoginToUser")" data-target="#userLogins">Add</button></div>
    <div id="userLogins">@Html.Partial("UserLoginsList", Model.Logins)</div>
    <h4>Homepage tabs <button class="btn btn-link" data-get="@Url.Action("GetHomepageTabPicker", New With {.userId = Model.Id})" data-target="#userChooser">add</button></h4>
    <div id="userViews">@Html.Partial("UserViewList", Model.UserViews)</div>
</div>
