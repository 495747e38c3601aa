@ModelType List(Of PTSAPINote)
@* The notes a status change sends, with their prompts, posted as sendTriggerNotes. *@
<form id="statusNotesForm">
    <p>This change sends these notes:</p>
    @For i = 0 To Model.Count - 1
        @Html.Partial("~/Views/Shared/EditorTemplates/PTSAPINote.vbhtml", Model(i), New ViewDataDictionary(Model(i)) With {.TemplateInfo = New TemplateInfo With {.HtmlFieldPrefix = "sendTriggerNotes[" & i & "]"}})
    Next
    <button type="button" class="btn btn-primary" data-action="statusConfirm">Change status</button>
</form>
