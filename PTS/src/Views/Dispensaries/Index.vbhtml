@Code
    ViewBag.Title = "Dispensaries"
    ViewBag.Search = Url.Action("DispensariesSearch")
    ViewBag.SearchMethod = "POST"
    ViewBag.Edit = Url.Action("Edit") & "?id="
    Layout = "~/Views/Shared/_Admin2.vbhtml"
End Code
<button class="btn btn-default" data-get="@Url.Action("Create")">New dispensary</button>
