@Code
    ViewBag.Title = "Windows logon"
End Code
<h2>@ViewBag.Title</h2>
<p class="text-danger">Your Windows logon could not sign you in.</p>
@If ViewBag.AllowRegistration Then
    @<p>@Html.ActionLink("Register", "Register")</p>
End If
<p>@Html.ActionLink("Log in with a user name", "Login")</p>
