@ModelType List(Of DispensaryPrinter)
<table class="table table-condensed">
    @For Each p In Model
        @<tr><td>@p.Printer.Description</td><td>@(If(p.isAutomatedDefault <> "", "automated default for types " & p.isAutomatedDefault, ""))</td>
            <td class="text-right"><button class="btn btn-xs btn-danger" data-post="@Url.Action("RemovePrinterFromDispensary", "Dispensaries")" data-args='{"dispensaryId":@p.DispensaryID,"printerId":@p.PrinterID}' data-target="#dispPrinters">remove</button></td></tr>
    Next
</table>
