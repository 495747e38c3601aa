@ModelType List(Of WardDispensary)
<table class="table table-condensed">
    @For Each d In Model
        @<tr><td>@d.Dispensary.Description @If d.isAutomatedDefault Then @<span class="label label-info">default</span> End If</td>
            <td class="text-right"><button class="btn btn-xs btn-default" data-post="@Url.Action("DefaultDispensaryForWard", "Wards")" data-args='{"wardId":@d.WardID,"dispensaryId":@d.DispensaryID}' data-target="#wardDispensaries">make default</button>
                <button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveDispensaryFromWard", "Wards")" data-args='{"wardId":@d.WardID,"dispensaryId":@d.DispensaryID}' data-target="#wardDispensaries">remove</button></td></tr>
    Next
</table>
