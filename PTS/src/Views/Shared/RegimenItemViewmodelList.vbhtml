@ModelType List(Of RegimenItemViewModel)
<table class="table table-condensed">
    <thead><tr><th>Requested</th><th>Drug</th><th>Doses</th><th>Type</th><th></th></tr></thead>
    <tbody>
        @For Each b In Model
            Dim p = "Batches[" & b.RegimenItemViewModelID.ToString & "]."
            @<tr class="batch">
                <td>@b.Requested.ToString("ddd dd MMM yyyy HH:mm")
                    <input type="hidden" name="Batches.Index" value="@b.RegimenItemViewModelID" />
                    <input type="hidden" name="@(p)RegimenItemViewModelID" value="@b.RegimenItemViewModelID" />
                    <input type="hidden" name="@(p)PrescriptionTypeID" value="@b.PrescriptionTypeID" />
                    <input type="hidden" name="@(p)Requested" value="@b.Requested.ToString("yyyy-MM-ddTHH:mm")" />
                    <input type="hidden" name="@(p)TargetCompletionTime" value="@b.TargetCompletionTime.ToString("yyyy-MM-ddTHH:mm")" />
                    <input type="hidden" name="@(p)DrugID" value="@b.DrugID" />
                    <input type="hidden" name="@(p)Doses" value="@b.Doses" />
                    <input type="hidden" name="@(p)ShowDoses" value="@b.ShowDoses.ToString" /></td>
                <td>@(If(b.Drug IsNot Nothing, b.Drug.Description, b.DrugID))</td>
                <td>@(If(b.ShowDoses, b.Doses.ToString, ""))</td>
                <td>@(If(ViewBag.BatchTypes Is Nothing, b.PrescriptionTypeID.ToString, CType(ViewBag.BatchTypes, SelectList).Where(Function(i) i.Value = b.PrescriptionTypeID.ToString).Select(Function(i) i.Text).FirstOrDefault))</td>
                <td><button type="button" class="btn btn-link remove-row"><i class="fa fa-times"></i></button></td>
            </tr>
        Next
    </tbody>
</table>
