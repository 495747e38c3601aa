@ModelType List(Of WardDrug)
<table class="table table-condensed">
    @For Each d In Model
        @<tr><td>@d.Drug.Description</td><td>@(If(d.Stock, "stock", "non-stock"))</td>
            <td class="text-right"><button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveDrugFromWard", "Wards")" data-args='{"wardDrugId":@d.WardDrugID}' data-target="#wardDrugs">remove</button></td></tr>
    Next
</table>
