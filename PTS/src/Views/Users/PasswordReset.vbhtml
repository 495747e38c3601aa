<div class="admin-pick admin-chooser well">
    @If ViewBag.confirmCurrent Then
        @<div class="form-group"><label>Current password</label><input type="password" name="currentPassword" class="form-control" /></div>
    End If
    <div class="form-group"><label>New password</label><input type="password" name="newPassword" class="form-control" /></div>
    <button class="btn btn-primary" data-post="@Url.Action("PasswordReset", "Users")" data-then="none">Change the password</button>
</div>
