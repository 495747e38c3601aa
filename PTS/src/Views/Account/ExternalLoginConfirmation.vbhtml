@ModelType ExternalLoginConfirmationViewModel
@Code
    ViewBag.Title = "Windows logon"
End Code
<h2>@ViewBag.Title</h2>
@Using Html.BeginForm("ExternalLoginConfirmation", "Account", New With {.ReturnUrl = ViewBag.ReturnUrl}, FormMethod.Post)
    @Html.AntiForgeryToken()
    @Html.ValidationSummary("", New With {.class = "text-danger"})
    @<div class="form-group col-md-4">@Html.LabelFor(Function(m) m.Email) @Html.TextBoxFor(Function(m) m.Email, New With {.class = "form-control"})</div>
    @<button type="submit" class="btn btn-primary">Register</button>
End Using
