@ModelType List(Of Ward)
@Code
    Dim def As SelectListItem = ViewBag.defaultWard
End Code
<div class="admin-pick admin-chooser well">
    @For Each w In Model
        @<div><label class="checkbox-inline"><input type="checkbox" class="pick" value="@w.WardID" /> @w.Description</label>
            <label class="radio-inline"><input type="radio" name="defaultWardId" value="@w.WardID" /> default</label></div>
    Next
    <div class="radio"><label><input type="radio" name="defaultWardId" value="@(If(def Is Nothing, "0", def.Value))" checked /> Keep the default ward @(If(def Is Nothing, "", def.Text))</label></div>
    <button class="btn btn-primary" data-post="@Url.Action("AddWardsToUser", "Users")" data-pick="wardIds" data-target="#userWards">Add</button>
</div>
