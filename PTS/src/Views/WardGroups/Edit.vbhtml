@ModelType WardGroup
@Code
    ViewBag.wardGroupId = Model.WardGroupID
End Code
<div data-args='{"wardGroupId":@Model.WardGroupID}'>
    @Using Html.BeginForm("Edit", "WardGroups", FormMethod.Post, New With {.class = "admin-form"})
        @Html.AntiForgeryToken()
        @Html.ValidationSummary()
        @Html.HiddenFor(Function(m) m.WardGroupID)
        @<div class="form-group">@Html.LabelFor(Function(m) m.Description) @Html.TextBoxFor(Function(m) m.Description, New With {.class = "form-control"})</div>
        @<div class="checkbox"><label>@Html.CheckBoxFor(Function(m) m.UsedForCollection) @Html.DisplayNameFor(Function(m) m.UsedForCollection)</label></div>
        @<button type="submit" class="btn btn-primary">Save</button>
        @If ViewBag.canDelete Then
            @<button class="btn btn-danger" data-post="@Url.Action("Delete")" data-args='{"id":@Model.WardGroupID}' data-confirm="Delete this ward group?" data-then="none">Delete</button>
        End If
    End Using
    <h4>Wards <button class="btn btn-link" data-get="@Url.Action("GetWardsChooser")?wardGroupId=@Model.WardGroupID&ShowUsedForCollection=false" data-target="#groupChooser">add</button></h4>
    <div id="groupWards">@Html.Partial("WardsList", If(Model.Wards, New List(Of Ward)))</div>
    <div id="groupChooser"></div>
    <h4>Collection times</h4>
    <div class="admin-pick form-inline"><input name="wardGroupTime" class="form-control" placeholder="hh:mm" />
        <button class="btn btn-default" data-post="@Url.Action("AddWardGroupTimeToWardGroup")" data-target="#groupTimes">Add</button></div>
    <div id="groupTimes">@Html.Partial("WardGroupTimesList", Model.CollectionTimes)</div>
</div>
