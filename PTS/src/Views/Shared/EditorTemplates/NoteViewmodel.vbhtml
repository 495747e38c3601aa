@ModelType NoteViewModel
@Code
    Dim id = Model.NoteViewModelID.ToString
    Dim p = "Notes[" & id & "]."
End Code
<div class="well well-sm note">
    <input type="hidden" name="Notes.Index" value="@id" />
    <input type="hidden" name="@(p)NoteViewModelID" value="@id" />
    <input type="hidden" name="@(p)NoteId" value="@Model.NoteId" />
    <input type="hidden" name="@(p)Text" value="@Model.Text" />
    @If Model.allowDeletion Then
        @<button type="button" class="close remove-row">&times;</button>
    End If
    <i class="fa @(If(Model.Note IsNot Nothing, Model.Note.Icon, ""))"></i> @Model.Text
    @If Model.noteDate.HasValue Then
        @<input type="datetime-local" name="@(p)noteDate" value="@Model.noteDate.Value.ToString("yyyy-MM-ddTHH:mm")" class="form-control input-sm" />
    End If
    @If Model.Note IsNot Nothing AndAlso Model.Note.PromptForFreeText Then
        @<input name="@(p)noteFreeText" value="@Model.noteFreeText" class="form-control input-sm" placeholder="Text" />
    End If
</div>
