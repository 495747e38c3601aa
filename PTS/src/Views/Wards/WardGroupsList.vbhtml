@ModelType List(Of WardGroup)
<table class="table table-condensed">
    @For Each g In Model
        @<tr><td>@g.Description</td>
            <td class="text-right"><button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveWardGroupFromWard", "Wards")" data-args='{"wardId":@ViewBag.wardId,"wardGroupId":@g.WardGroupID}' data-target="#wardGroups">remove</button></td></tr>
    Next
</table>
