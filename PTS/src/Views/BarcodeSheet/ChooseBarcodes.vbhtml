@ModelType IEnumerable(Of KeyValuePair(Of String, String))
@Code
    Dim sheet As BarcodeSheet = ViewBag.barcodeSheet
End Code
<div class="labels-pick panel panel-default">
    <div class="panel-body">
        <div class="form-inline">
            <select name="pageId" class="form-control">
                @For i As Integer = 0 To sheet.Pages.Count - 1
                    @<option value="@sheet.Pages(i).BarcodePageID">Page @(i + 1)</option>
                Next
            </select>
            <select name="typeOfBarcode" class="form-control"><option value="Normal">Barcode</option><option value="QR">QR code</option></select>
            <button class="btn btn-primary" data-post="@Url.Action("AddBarcodesToPage", "BarcodeSheet")">Add to page</button>
        </div>
        @* Commas separate the posted lists: a key's commas travel as "~" (the action turns them back for QR codes). *@
        @For Each kv In Model
            @<div class="checkbox"><label><input type="checkbox" name="barcodeIds" value="@kv.Key.Replace(",", "~")" data-label-for="barcodeLabels" data-label="@kv.Value.Replace(",", " ")" /> @kv.Value</label></div>
        Next
    </div>
</div>
