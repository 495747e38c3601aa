@ModelType List(Of KeyValuePair(Of Integer, String))
<div class="admin-pick admin-chooser well form-inline">
    <select name="sourceWardId" class="form-control">
        @For Each w In If(Model, New List(Of KeyValuePair(Of Integer, String)))
            @<option value="@w.Key">@w.Value</option>
        Next
    </select>
    <button class="btn btn-primary" data-post="@Url.Action("CopyWardDrugs", "Wards")" data-args='{"targetWardId":@Request("wardId")}' data-target="#wardDrugs">Copy the drugs</button>
</div>
