@ModelType List(Of UserWard)
<table class="table table-condensed">
    @For Each u In Model
        @<tr><td>@u.PTSUser.Name @If u.IsDefault Then @<span class="label label-info">default ward</span> End If</td>
            <td class="text-right"><button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveUserFromWard", "Wards")" data-args='{"wardId":@u.WardID,"userWardId":@u.UserWardID}' data-target="#wardUsers">remove</button></td></tr>
    Next
</table>
