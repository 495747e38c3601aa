@ModelType List(Of NoteViewModel)
@For Each n In Model
    @Html.Partial("~/Views/Shared/EditorTemplates/NoteViewmodel.vbhtml", n)
Next
