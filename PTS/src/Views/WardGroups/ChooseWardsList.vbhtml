@ModelType List(Of Ward)
<div class="admin-pick admin-chooser well">
    @For Each w In Model
        @<div class="checkbox"><label><input type="checkbox" class="pick" value="@w.WardID" /> @w.Description</label></div>
    Next
    @If Request("wardGroupId") = "0" Then
        @If ViewBag.ShowUsedForCollection Then
            @<div class="checkbox"><label><input type="checkbox" name="UsedForCollection" /> Used for collection</label></div>
        End If
        @<button class="btn btn-primary" data-post="@Url.Action("Create", "WardGroups")" data-pick="WardIds">Create</button>
    Else
        @<button class="btn btn-primary" data-post="@Url.Action("AddWardsToWardGroup", "WardGroups")" data-pick="wardIds" data-target="#groupWards">Add</button>
    End If
</div>
