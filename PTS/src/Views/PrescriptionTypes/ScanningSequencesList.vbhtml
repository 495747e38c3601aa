@ModelType List(Of PrescriptionTypeScanningSequence)
<table class="table table-condensed">
    @For Each s In Model.OrderBy(Function(x) x.Sequence)
        @<tr><td>@s.Sequence</td><td>@(If(s.Activity Is Nothing, s.ActivityId.ToString(), s.Activity.Description))</td><td>@(If(s.IsOptional, "optional", ""))</td><td>@(If(s.ePrescribeCutOff, "e-prescribing cut-off", ""))</td>
            <td><button type="button" class="btn btn-link btn-xs" data-url="/PrescriptionTypes/RemoveActivityFromSequence" data-params='{"prescriptionTypeScanningSequenceId":@s.PrescriptionTypeScanningSequenceId,"prescriptionTypeId":@s.PrescriptionTypeId}' data-target="#ptSequences">Remove</button></td></tr>
    Next
</table>
