@Code
    ViewBag.Title = "Activity recorded"
End Code
<div class="alert alert-success"><i class="fa fa-check"></i> The activity has been recorded.</div>
<a href="@Url.Action("Index", "Home")">Back to the homepage</a>
