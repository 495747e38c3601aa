@ModelType List(Of UserDispensary)
<table class="table table-condensed">
    @For Each d In Model
        @<tr><td>@d.Dispensary.Description @If d.isDefault Then @<span class="label label-info">default</span> End If</td>
            <td class="text-right"><button class="btn btn-xs btn-default" data-post="@Url.Action("DefaultDispensaryForUser", "Users")" data-args='{"dispensaryId":@d.DispensaryID}' data-target="#userDispensaries">make default</button>
                <button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveDispensaryFromUser", "Users")" data-args='{"dispensaryId":@d.DispensaryID}' data-target="#userDispensaries">remove</button></td></tr>
    Next
</table>
