@ModelType IEnumerable(Of WardGroup)
<div class="admin-pick admin-chooser well">
    @For Each g In Model
        @<div class="checkbox"><label><input type="checkbox" class="pick" value="@g.WardGroupID" /> @g.Description</label></div>
    Next
    @If Request("bulk") = "1" Then
        @<button class="btn btn-primary" data-post="@Url.Action("AddWardGroupsToWards", "Wards")" data-pick="wardGroupIds" data-array="wardIds:#adminResults" data-then="none">Add to the ticked wards</button>
    Else
        @<button class="btn btn-primary" data-post="@Url.Action("AddWardGroupsToWard", "Wards")" data-pick="wardGroupIds" data-target="#wardGroups">Add</button>
    End If
</div>
