@Code
    ViewBag.Title = "Ward groups"
    ViewBag.Search = Url.Action("WardGroupsSearch")
    ViewBag.Edit = Url.Action("Edit") & "?id="
    Layout = "~/Views/Shared/_Admin2.vbhtml"
End Code
<button class="btn btn-default" data-get="@Url.Action("GetWardsChooser")?wardGroupId=0&ShowUsedForCollection=true">New ward group</button>
