@ModelType HomepageTabSort
@Code
    Dim i = Guid.NewGuid.ToString("N")
    Dim p = "HomepageTabSorts[" & i & "]."
End Code
<div class="form-inline admin-item">
    <input type="hidden" name="HomepageTabSorts.Index" value="@i" />
    <input type="hidden" name="@(p)HomepageTabSortID" value="@Model.HomepageTabSortID" />
    <input type="hidden" name="@(p)HomepageTabID" value="@Model.HomepageTabID" />
    <input type="hidden" name="@(p)TableToSort" value="@Model.TableToSort" />
    @Html.DropDownList(p & "FieldToSort", New SelectList(DirectCast(ViewBag.Sorts, SelectList), "Value", "Text", Model.FieldToSort), New With {.class = "form-control input-sm"})
    @Html.DropDownList(p & "SortDirection", New SelectList(DirectCast(ViewBag.SortDirections, SelectList), "Value", "Text", Model.SortDirection), New With {.class = "form-control input-sm"})
    <input name="@(p)SortIndex" value="@Model.SortIndex" size="2" class="form-control input-sm" />
    <label class="checkbox-inline"><input type="checkbox" name="@(p)IsGrouping" value="true" @(If(Model.IsGrouping, "checked", "")) /> group</label>
    <button type="button" class="btn btn-xs btn-danger" onclick="$(this).closest('.admin-item').remove()">remove</button>
</div>
