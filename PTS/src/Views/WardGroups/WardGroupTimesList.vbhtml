@ModelType List(Of WardGroupTime)
<table class="table table-condensed">
    @For Each t In Model
        @<tr><td>@t.CollectionTime</td>
            <td class="text-right"><button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveWardGroupTimeFromWardGroup", "WardGroups")" data-args='{"wardGroupId":@t.WardGroupID,"wardGroupTimeId":@t.WardGroupTimeID}' data-target="#groupTimes">remove</button></td></tr>
    Next
</table>
