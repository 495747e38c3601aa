@ModelType List(Of PrescriptionType)
<table class="table table-condensed">
    @For Each t In Model
        @<tr><td>@t.PrescriptionTypeID</td><td>@t.Description</td>
            <td class="text-right"><button class="btn btn-xs btn-danger" data-post="@Url.Action("RemovePrescriptionTypeFromDispensary", "Dispensaries")" data-args='{"prescriptionTypeId":@t.PrescriptionTypeID}' data-target="#dispTypes">remove</button></td></tr>
    Next
</table>
