@ModelType List(Of GTIN)
<table class="table table-condensed">
    @For Each g In Model
        @<tr><td>@g.GTINID</td><td><button type="button" class="btn btn-link btn-xs" data-url="/Drugs/RemoveGTINFromDrug" data-params='{"drugID":"@g.DrugID","GTIN":"@g.GTINID"}' data-target="#drugGTINs">Remove</button></td></tr>
    Next
</table>
