@Code
    ViewBag.Title = "Forgotten password"
End Code
<h2>@ViewBag.Title</h2>
@If ViewBag.LogonError IsNot Nothing Then
    @<p class="text-danger">@ViewBag.LogonError</p>
Else
    @<p>Please check your e-mail to reset your password.</p>
End If
