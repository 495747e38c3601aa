@ModelType List(Of EPrescribeOrderTypeMapping)
<table class="table table-condensed">
    @For Each m In Model
        @<tr><td>@m.OrderType</td><td>@m.SubType</td>
            <td><button type="button" class="btn btn-link btn-xs" data-url="/PrescriptionTypes/RemoveEPrescribeMappingFromPrescriptionType" data-params='{"EPrescribeId":@m.EPrescribeOrderTypeMappingID,"prescriptionTypeId":@m.PrescriptionTypeID}' data-target="#ptEPrescribe">Remove</button></td></tr>
    Next
</table>
