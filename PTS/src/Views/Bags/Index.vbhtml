@Code
    ViewBag.Title = "Bags"
    ViewBag.Search = Url.Action("BagsSearch")
    ViewBag.Edit = Url.Action("Edit") & "?id="
    ViewBag.Bulk = "1"
    Layout = "~/Views/Shared/_Admin2.vbhtml"
End Code
<p><button class="btn btn-default" data-get="@Url.Action("GetCreateBagChooser")">New bags</button></p>
<p>Ticked bags: <button class="btn btn-link" data-get="@Url.Action("GetTypeDescriptionsChooser")">set the type</button></p>
