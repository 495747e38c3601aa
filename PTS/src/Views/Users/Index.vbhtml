@Code
    ViewBag.Title = "Users"
    ViewBag.Search = Url.Action("UsersSearch")
    ViewBag.Edit = Url.Action("Edit") & "?id="
    Layout = "~/Views/Shared/_Admin2.vbhtml"
End Code
<button class="btn btn-default" data-get="@Url.Action("GetUserTemplateChooser")">New user</button>
