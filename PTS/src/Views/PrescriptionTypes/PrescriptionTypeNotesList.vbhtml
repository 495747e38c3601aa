@ModelType List(Of PrescriptionTypeNote)
<table class="table table-condensed">
    @For Each n In Model
        @<tr><td>@(If(n.Note Is Nothing, n.NoteID.ToString(), n.Note.AbbreviatedText))</td><td>@PTS.Controllers.PTSShared.GetDisplayName(n.SendTrigger)</td>
            <td><button type="button" class="btn btn-link btn-xs" data-url="/PrescriptionTypes/RemoveNoteFromPrescriptionType" data-params='{"prescriptionTypeNoteId":@n.PrescriptionTypeNoteID,"prescriptionTypeId":@n.PrescriptionTypeID}' data-target="#ptNotes">Remove</button></td></tr>
    Next
</table>
