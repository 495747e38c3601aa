@ModelType IEnumerable(Of Note)
@For Each n In Model
    @<div class="radio"><label><input type="radio" name="noteId" value="@n.NoteID" /> @n.AbbreviatedText</label></div>
Next
<label>Send when</label>
<select name="sendTrigger" class="form-control input-sm">
    @For Each t As PrescriptionTypeNote.SendTriggers In ViewBag.sendtriggerlist
        @<option value="@CInt(t)">@PTS.Controllers.PTSShared.GetDisplayName(t)</option>
    Next
</select>
