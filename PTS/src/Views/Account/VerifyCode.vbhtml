@ModelType VerifyCodeViewModel
@Code
    ViewBag.Title = "Verify"
End Code
<h2>@ViewBag.Title</h2>
@Using Html.BeginForm("VerifyCode", "Account", FormMethod.Post, New With {.class = "col-md-4"})
    @Html.AntiForgeryToken()
    @Html.HiddenFor(Function(m) m.Provider)
    @Html.HiddenFor(Function(m) m.ReturnUrl)
    @Html.HiddenFor(Function(m) m.RememberMe)
    @Html.ValidationSummary("", New With {.class = "text-danger"})
    @<div class="form-group">@Html.LabelFor(Function(m) m.Code) @Html.TextBoxFor(Function(m) m.Code, New With {.class = "form-control"})</div>
    @<div class="checkbox"><label>@Html.CheckBoxFor(Function(m) m.RememberBrowser) Remember this browser</label></div>
    @<button type="submit" class="btn btn-primary">Submit</button>
End Using
