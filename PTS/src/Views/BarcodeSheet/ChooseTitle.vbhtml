@ModelType BarcodeSheet
<div class="labels-pick panel panel-default" data-args='{"typeOfTitle":"@ViewBag.typeOfTitle"}'>
    <div class="panel-body form-inline">
        <select name="pageId" class="form-control">
            @For i As Integer = 0 To Model.Pages.Count - 1
                @<option value="@Model.Pages(i).BarcodePageID">Page @(i + 1)</option>
            Next
        </select>
        <input name="text" class="form-control" size="50" placeholder="@ViewBag.typeOfTitle" />
        <button class="btn btn-primary" data-post="@Url.Action("AddTitle", "BarcodeSheet")">Add</button>
    </div>
</div>
