@ModelType List(Of RegimenItem)
<table class="table table-condensed">
    <tr><th>Prescription type</th><th>Drug</th><th>Schedule</th><th>Doses</th><th>Repetitions</th><th></th></tr>
    @For Each i In Model
        @<tr>
            <td>@(If(i.PrescriptionType Is Nothing, "", i.PrescriptionType.Description))</td>
            <td>@(If(i.Drug Is Nothing, i.DrugID, i.Drug.Description))</td>
            <td>@i.Schedule</td><td>@i.Doses</td><td>@i.WeeklyRepititions @PTS.Controllers.PTSShared.GetDisplayName(i.RepetitionType)</td>
            <td><button type="button" class="btn btn-link btn-xs" data-url="/Regimens/RemoveRegimenItemFromRegimen" data-params='{"regimenId":@ViewBag.regimenId,"regimenItemId":@i.RegimenItemID}' data-target="#regimenItems">Remove</button></td>
        </tr>
    Next
</table>
