@Imports Microsoft.AspNet.Identity
@Code
    ViewBag.Title = "Homepage tabs"
    ViewBag.Search = Url.Action("HomepagetabsSearch")
    ViewBag.Edit = Url.Action("ShowHomepageTabEditor", "Users") & "?userId=" & User.Identity.GetUserId & "&tabId="
    Layout = "~/Views/Shared/_Admin2.vbhtml"
End Code
<button class="btn btn-default" data-post="@Url.Action("AddHomepageTab")">New homepage tab</button>
