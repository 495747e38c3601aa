@ModelType IEnumerable(Of Dispensary)
<div class="labels-pick panel panel-default">
    <div class="panel-body">
        @Html.AntiForgeryToken()
        @If ViewBag.ShowPath Then
            @<div class="form-group"><label>Description</label><input name="Description" class="form-control" /></div>
            @<div class="form-group"><label>Path (printer queue name)</label><input name="Path" class="form-control" /></div>
        End If
        @For Each d In Model
            @<div class="checkbox"><label><input type="checkbox" name="dispensaryIds" value="@d.DispensaryID" /> @d.Description</label></div>
        Next
        <button class="btn btn-link" data-post="@Url.Action("GetPrescriptionTypeList", "Printers")" data-split="dispensaryIds" data-target="#printerTypes">Automated default for prescription types...</button>
        <div id="printerTypes"></div>
        @If ViewBag.ShowPath Then
            @<button class="btn btn-primary" data-post="@Url.Action("Create", "Printers")">Create printer</button>
        Else
            @<button class="btn btn-primary" data-post="@Url.Action("AddDispensariesToPrinter", "Printers")" data-target="#printerDispensaries">Add</button>
        End If
    </div>
</div>
