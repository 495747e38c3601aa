@ModelType LoginViewModel
@Code
    ViewBag.Title = "Log in"
End Code
<div class="row">
    <div class="col-md-4 col-md-offset-4">
        <h2>@ViewBag.Title</h2>
        @Using Html.BeginForm("Login", "Account", New With {.ReturnUrl = ViewBag.ReturnUrl}, FormMethod.Post)
            @Html.AntiForgeryToken()
            @Html.ValidationSummary(True, "", New With {.class = "text-danger"})
            @<div class="form-group">
                @Html.LabelFor(Function(m) m.UserName)
                @Html.TextBoxFor(Function(m) m.UserName, New With {.class = "form-control", .autofocus = "autofocus"})
                @Html.ValidationMessageFor(Function(m) m.UserName, "", New With {.class = "text-danger"})
            </div>
            @<div class="form-group">
                @Html.LabelFor(Function(m) m.Password)
                @Html.PasswordFor(Function(m) m.Password, New With {.class = "form-control"})
                @Html.ValidationMessageFor(Function(m) m.Password, "", New With {.class = "text-danger"})
            </div>
            @<div class="checkbox"><label>@Html.CheckBoxFor(Function(m) m.RememberMe) @Html.DisplayNameFor(Function(m) m.RememberMe)</label></div>
            @<button type="submit" class="btn btn-primary">Log in</button>
        End Using
        <p>
            @Html.ActionLink("Forgotten your password?", "ForgotPassword")
            @If ViewBag.AllowRegistration Then
                @<span> | @Html.ActionLink("Register", "Register")</span>
            End If
        </p>
    </div>
</div>
