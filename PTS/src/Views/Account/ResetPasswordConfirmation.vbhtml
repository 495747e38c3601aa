@Code
    ViewBag.Title = "Reset password"
End Code
<h2>@ViewBag.Title</h2>
@If ViewBag.LogonError IsNot Nothing Then
    @<p class="text-danger">@ViewBag.LogonError</p>
Else
    @<p>Your password has been reset. @Html.ActionLink("Log in", "Login")</p>
End If
