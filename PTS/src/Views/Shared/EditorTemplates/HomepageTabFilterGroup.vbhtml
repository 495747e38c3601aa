@Code
    Dim g = ViewData("FilterGroupId")
    Dim filters As List(Of HomepageTabFilter) = If(ViewData("GroupFilters"), New List(Of HomepageTabFilter))
End Code
<div class="panel panel-default">
    <div class="panel-heading admin-pick form-inline">Filter group @g
        @Html.DropDownList("FieldToFilter", DirectCast(ViewBag.Filters, SelectList), New With {.class = "form-control input-sm"})
        <input type="hidden" name="filterGroup" value="@g" />
        <button class="btn btn-default btn-sm" data-post="@Url.Action("AddHomepageTabFilter", "Users")" data-append="#filters@(g)">add a filter</button>
    </div>
    <div class="panel-body" id="filters@(g)">
        @For Each f In filters
            @Html.Partial("~/Views/Shared/EditorTemplates/HomepageTabFilter.vbhtml", f)
        Next
    </div>
</div>
