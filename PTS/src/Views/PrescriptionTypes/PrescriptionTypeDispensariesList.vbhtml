@ModelType List(Of Dispensary)
<table class="table table-condensed">
    @For Each d In Model
        @<tr><td>@d.Description</td><td><button type="button" class="btn btn-link btn-xs" data-url="/PrescriptionTypes/RemoveDispensaryFromPrescriptionType" data-params='{"dispensaryId":@d.DispensaryID,"prescriptionTypeId":@ViewBag.PrescriptionTypeId}' data-target="#ptDispensaries">Remove</button></td></tr>
    Next
</table>
