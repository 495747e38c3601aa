@ModelType IEnumerable(Of DispensaryPrinter)
<table class="table table-condensed">
    <tr><th>@PTS.My.Resources.DisplayResources.Dispensary</th><th>Automated default for</th><th></th></tr>
    @For Each dp In Model
        @<tr>
            <td>@dp.Dispensary.Description</td>
            <td>@dp.DefaultForTypesList</td>
            <td><button class="btn btn-link btn-xs" data-post="@Url.Action("RemoveDispensaryFromPrinter", "Printers")" data-args='{"printerId":@dp.PrinterID,"dispensaryId":@dp.DispensaryID}' data-target="#printerDispensaries">Remove</button></td>
        </tr>
    Next
</table>
