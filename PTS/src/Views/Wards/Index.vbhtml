@Code
    ViewBag.Title = "Wards"
    ViewBag.Search = Url.Action("WardsSearch")
    ViewBag.Edit = Url.Action("Edit") & "?id="
    ViewBag.Bulk = "1"
    Layout = "~/Views/Shared/_Admin2.vbhtml"
End Code
<p><button class="btn btn-default" data-get="@Url.Action("GetPasswordChooser")">New ward</button></p>
<p>Ticked wards:
    <button class="btn btn-link" data-get="@Url.Action("GetDispensariesChooser")?wardId=0&bulk=1">add dispensaries</button>
    <button class="btn btn-link" data-get="@Url.Action("GetWardGroupsChooser")?wardId=0&bulk=1">add ward groups</button></p>
