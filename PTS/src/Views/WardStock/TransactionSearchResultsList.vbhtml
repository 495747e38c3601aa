@ModelType List(Of TransactionSearchResult)
@If ViewBag.Filters <> "" Then
    @<p class="text-muted">@Html.Raw(ViewBag.Filters)</p>
End If
<table class="table table-condensed table-striped">
    <thead><tr><th>Date</th><th>Transaction</th><th>Drug</th><th>Doses</th><th>Ward / dispensary</th><th>Patient</th><th>Requisition</th><th>By</th><th>Witness</th><th>Reason</th></tr></thead>
    <tbody>
        @For Each r In Model
            @<tr>
                <td>@r.TransactionDate.ToString("dd/MM/yyyy HH:mm")</td>
                <td>@(If(r.TypeDescription, PTS.Controllers.PTSShared.GetDisplayName(r.Type)))</td>
                <td>@r.DrugDescription</td>
                <td>@r.NoOfDoses.ToString("0.##") @r.DoseUnitDescription</td>
                <td>@(If(r.WardDescription, r.DispensaryDescription))@(If(r.ToWardDescription <> "", " to " & r.ToWardDescription, ""))</td>
                <td>@r.PatientName</td>
                <td>@r.RequisitionNumber</td>
                <td>@r.InstigatorName</td>
                <td>@r.WitnessName</td>
                <td>@r.ReasonForAmendmentDescription</td>
            </tr>
        Next
    </tbody>
</table>
