@ModelType List(Of KeyValuePair(Of String, String))
@Code
    Dim sort = Request("filterType") = "Sort" OrElse Request("filterType") = "1"
End Code
<div class="admin-pick admin-chooser form-inline">
    <select name="@(If(sort, "FieldToSort", "FieldToFilter"))" class="form-control input-sm">
        @For Each f In Model
            @<option value="@f.Key">@f.Value</option>
        Next
    </select>
    @If sort Then
        @<button class="btn btn-default btn-sm" data-post="@Url.Action("AddHomepageTabSort", "Users")" data-append="#tabSorts">Add the sort</button>
    Else
        @<input type="hidden" name="filterGroup" value="1" />
        @<button class="btn btn-default btn-sm" data-post="@Url.Action("AddHomepageTabFilter", "Users")" data-append="#filters1">Add the filter</button>
    End If
</div>
