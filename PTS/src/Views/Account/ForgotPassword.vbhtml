@ModelType ForgotViewModel
@Code
    ViewBag.Title = "Forgotten password"
End Code
<h2>@ViewBag.Title</h2>
@Using Html.BeginForm("ForgotPassword", "Account", FormMethod.Post, New With {.class = "col-md-4"})
    @Html.AntiForgeryToken()
    @Html.ValidationSummary("", New With {.class = "text-danger"})
    @<div class="form-group">@Html.LabelFor(Function(m) m.UserName) @Html.TextBoxFor(Function(m) m.UserName, New With {.class = "form-control"})</div>
    @<button type="submit" class="btn btn-primary">E-mail me a link</button>
End Using
