@ModelType List(Of Ward)
<table class="table table-condensed">
    @For Each w In Model
        @<tr><td>@w.Description</td>
            <td class="text-right"><button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveWardFromWardGroup", "WardGroups")" data-args='{"wardGroupId":@ViewBag.wardGroupId,"wardId":@w.WardID}' data-target="#groupWards">remove</button></td></tr>
    Next
</table>
