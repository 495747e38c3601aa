@Code
    ViewBag.Title = "Confirm e-mail"
End Code
<h2>@ViewBag.Title</h2>
<p>Thank you for confirming your e-mail address. @Html.ActionLink("Log in", "Login")</p>
