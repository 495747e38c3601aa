@Code
    ViewBag.Title = "Registration"
End Code
<h2>@ViewBag.Title</h2>
<p>@PTS.My.Resources.DisplayResources.RegisterConfirmation</p>
<p>@Html.ActionLink("Log in", "Login")</p>
