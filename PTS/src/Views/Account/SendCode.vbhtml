@ModelType SendCodeViewModel
@Code
    ViewBag.Title = "Send a security code"
End Code
<h2>@ViewBag.Title</h2>
@Using Html.BeginForm("SendCode", "Account", FormMethod.Post, New With {.class = "col-md-4"})
    @Html.AntiForgeryToken()
    @Html.HiddenFor(Function(m) m.ReturnUrl)
    @Html.HiddenFor(Function(m) m.RememberMe)
    @<div class="form-group"><label>Send the code by</label> @Html.DropDownListFor(Function(m) m.SelectedProvider, Model.Providers, New With {.class = "form-control"})</div>
    @<button type="submit" class="btn btn-primary">Send</button>
End Using
