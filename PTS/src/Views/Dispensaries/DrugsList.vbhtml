@ModelType List(Of DispensaryDrug)
<table class="table table-condensed">
    @For Each d In Model
        @<tr><td>@d.Drug.Description</td>
            <td class="text-right"><button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveDrugFromDispensary", "Dispensaries")" data-args='{"dispensaryDrugId":@d.DispensaryDrugID}' data-target="#dispDrugs">remove</button></td></tr>
    Next
</table>
