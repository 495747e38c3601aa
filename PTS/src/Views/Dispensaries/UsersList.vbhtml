@ModelType List(Of UserDispensary)
<table class="table table-condensed">
    @For Each u In Model
        @<tr><td>@u.PTSUser.Name @If u.isDefault Then @<span class="label label-info">default</span> End If</td><td>@(If(u.displayOnHomepage, "on the home page", ""))</td>
            <td class="text-right"><button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveUserFromDispensary", "Dispensaries")" data-args='{"dispensaryId":@u.DispensaryID,"userDispensaryId":@u.UserDispensaryID}' data-target="#dispUsers">remove</button></td></tr>
    Next
</table>
