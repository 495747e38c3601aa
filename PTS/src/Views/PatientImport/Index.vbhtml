@Code
    ViewBag.Title = "Patient import"
End Code
<h2>@ViewBag.Title</h2>
@Html.Raw(ViewBag.Result)
@Using Html.BeginForm("Index", "PatientImport", FormMethod.Post, New With {.enctype = "multipart/form-data"})
    @<div class="form-group"><label>Tab-delimited file (first line is the header): national ID, forename, family name, local ID</label><input type="file" name="file" /></div>
    @<button type="submit" class="btn btn-primary">Import</button>
End Using
