@ModelType IEnumerable(Of Dispensary)
@Code
    Dim bulk = Request("bulk") = "1"
    Dim def As SelectListItem = ViewBag.defaultDispensary
End Code
<div class="admin-pick admin-chooser well">
    @If bulk Then
        @<p>Dispensaries to add to the wards ticked in the search results:</p>
    End If
    @For Each d In Model
        @<div><label class="checkbox-inline"><input type="checkbox" class="pick" value="@d.DispensaryID" /> @d.Description</label>
            <label class="radio-inline"><input type="radio" name="@(If(bulk, "automatedDispensaryId", "defaultDispensaryId"))" value="@d.DispensaryID" /> default</label></div>
    Next
    @If def IsNot Nothing Then
        @<p class="help-block">Current default: @def.Text</p>
    End If
    @If bulk Then
        @<button class="btn btn-primary" data-post="@Url.Action("AddDispensariesToWards", "Wards")" data-pick="dispensaryIds" data-array="wardIds:#adminResults" data-then="none">Add</button>
    Else
        @<button class="btn btn-primary" data-post="@Url.Action("AddDispensariesToWard", "Wards")" data-pick="dispensaryIds" data-target="#wardDispensaries">Add</button>
    End If
</div>
