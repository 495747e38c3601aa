@ModelType List(Of PrescriptionType)
<table class="table table-condensed">
    @For Each t In Model
        @<tr><td>@t.Description</td>
            <td class="text-right"><button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveTypeFromBag", "Bags")" data-args='{"bagId":@ViewBag.bagID,"typeId":@t.PrescriptionTypeID}' data-target="#bagTypes">remove</button></td></tr>
    Next
</table>
