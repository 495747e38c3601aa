@ModelType PTSAPINote
@* The prompts of a note (date, required/requested date, free text, signature, drugs); the fields keep the template's prefix. *@
@Code
    Dim n = Model.Note
End Code
<div class="note-prompt well well-sm" data-note="@Model.NoteId">
    <p><strong>@Model.Text</strong></p>
    @Html.HiddenFor(Function(m) m.NoteId)
    @Html.HiddenFor(Function(m) m.targetId)
    @Html.HiddenFor(Function(m) m.targetType)
    @Html.HiddenFor(Function(m) m.userBarcode)
    @Html.HiddenFor(Function(m) m.Text)
    @Html.HiddenFor(Function(m) m.signatureType)
    @Html.HiddenFor(Function(m) m.signaturePTSUserID)
    @Html.Hidden("dateRecorded", Model.dateRecorded.Value.ToString("yyyy-MM-dd HH:mm:ss"))
    @If n.PromptForDateTime Then
        @<div class="form-group"><label>Date and time</label>@Html.TextBox("noteDate", Model.noteDate.Value.ToString("yyyy-MM-dd HH:mm"), New With {.class = "form-control"})</div>
    End If
    @If n.ChangeRequiredDate Then
        @<div class="form-group"><label>Required by</label>@Html.TextBox("requiredNoteDate", Date.Now.ToString("yyyy-MM-dd HH:mm"), New With {.class = "form-control"})</div>
    End If
    @If n.ChangeRequestedDate Then
        @<div class="form-group"><label>Requested</label>@Html.TextBox("requestedNoteDate", Date.Now.ToString("yyyy-MM-dd HH:mm"), New With {.class = "form-control"})</div>
    End If
    @If n.PromptForFreeText Then
        @<div class="form-group"><label>Text</label>@Html.TextArea("noteFreeText", "", New With {.class = "form-control", .rows = 2})</div>
    End If
    @If n.PromptForSignature Then
        @<div class="form-group"><label>Signature (typed)</label>@Html.TextBox("signatureText", "", New With {.class = "form-control"})</div>
    End If
    @If n.PromptForDrugDispensed Then
        @<div class="form-group"><label>Drug dispensed (code)</label>@Html.TextBox("DrugDispensedId", "", New With {.class = "form-control"})</div>
    End If
    @If n.PromptForDrugRequested Then
        @<div class="form-group"><label>Drug requested (code)</label>@Html.TextBox("DrugRequestedId", "", New With {.class = "form-control"})</div>
    End If
</div>
