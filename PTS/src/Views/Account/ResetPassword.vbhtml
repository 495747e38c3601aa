@ModelType ResetPasswordViewModel
@Code
    ViewBag.Title = "Reset password"
End Code
<h2>@ViewBag.Title</h2>
@Using Html.BeginForm("ResetPassword", "Account", FormMethod.Post, New With {.class = "col-md-4"})
    @Html.AntiForgeryToken()
    @Html.ValidationSummary("", New With {.class = "text-danger"})
    @<input type="hidden" name="Code" value="@Request.QueryString("code")" />
    @<div class="form-group">@Html.LabelFor(Function(m) m.UserName) @Html.TextBoxFor(Function(m) m.UserName, New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.Password) @Html.PasswordFor(Function(m) m.Password, New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.ConfirmPassword) @Html.PasswordFor(Function(m) m.ConfirmPassword, New With {.class = "form-control"})</div>
    @<button type="submit" class="btn btn-primary">Reset</button>
End Using
