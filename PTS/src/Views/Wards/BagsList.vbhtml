@ModelType List(Of Bag)
<table class="table table-condensed">
    @For Each b In Model
        @<tr><td>@b.Description</td>
            <td class="text-right"><button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveBagFromWard", "Wards")" data-args='{"wardId":@ViewBag.wardId,"bagId":@b.BagID}' data-target="#wardBags">remove</button></td></tr>
    Next
</table>
