@ModelType Ward
@Code
    ViewBag.wardId = Model.WardID
End Code
<div data-args='{"wardId":@Model.WardID}'>
    @Using Html.BeginForm("Edit", "Wards", FormMethod.Post, New With {.class = "admin-form"})
        @Html.AntiForgeryToken()
        @Html.ValidationSummary()
        @Html.HiddenFor(Function(m) m.WardID)
        @<div class="form-group">@Html.LabelFor(Function(m) m.Description) @Html.TextBoxFor(Function(m) m.Description, New With {.class = "form-control"})</div>
        @<div class="form-group">@Html.LabelFor(Function(m) m.EPrescribingID) @Html.TextBoxFor(Function(m) m.EPrescribingID, New With {.class = "form-control"})</div>
        @<div class="form-group">@Html.LabelFor(Function(m) m.BalanceCheckInterval) @Html.TextBoxFor(Function(m) m.BalanceCheckInterval, New With {.class = "form-control"})</div>
        @<div class="checkbox"><label>@Html.CheckBoxFor(Function(m) m.IsOpen) @Html.DisplayNameFor(Function(m) m.IsOpen)</label></div>
        @<div class="checkbox"><label>@Html.CheckBoxFor(Function(m) m.IsDischargeLounge) @Html.DisplayNameFor(Function(m) m.IsDischargeLounge)</label></div>
        @If ViewBag.UsingCDRegister = "True" Then
            @<div class="checkbox"><label>@Html.CheckBoxFor(Function(m) m.UsingCDKeyHandovers) @Html.DisplayNameFor(Function(m) m.UsingCDKeyHandovers)</label></div>
        Else
            @Html.HiddenFor(Function(m) m.UsingCDKeyHandovers)
        End If
        @<button type="submit" class="btn btn-primary">Save</button>
        @If ViewBag.canDelete Then
            @<button class="btn btn-danger" data-post="@Url.Action("Delete")" data-args='{"id":@Model.WardID}' data-confirm="Delete this ward?" data-then="none">Delete</button>
        End If
    End Using
    <h4>Dispensaries <button class="btn btn-link" data-get="@Url.Action("GetDispensariesChooser")?wardId=@Model.WardID" data-target="#wardChooser">add</button></h4>
    <div id="wardDispensaries">@Html.Partial("DispensariesList", Model.Dispensaries)</div>
    <h4>Bags <button class="btn btn-link" data-get="@Url.Action("GetBagsChooser")?wardId=@Model.WardID" data-target="#wardChooser">add</button></h4>
    <div id="wardBags">@Html.Partial("BagsList", Model.Bags)</div>
    <h4>Users <button class="btn btn-link" data-get="@Url.Action("GetUsersChooser")?wardId=@Model.WardID" data-target="#wardChooser">add</button></h4>
    <div id="wardUsers">@Html.Partial("UserWardsList", Model.UserWards)</div>
    <h4>Ward groups <button class="btn btn-link" data-get="@Url.Action("GetWardGroupsChooser")?wardId=@Model.WardID" data-target="#wardChooser">add</button></h4>
    <div id="wardGroups">@Html.Partial("WardGroupsList", Model.WardGroups)</div>
    <h4>Drugs
        <button class="btn btn-link" data-get="@Url.Action("GetWardDrugsChooser")?wardId=@Model.WardID" data-target="#wardChooser">add</button>
        <button class="btn btn-link" data-get="@Url.Action("GetWardsWithDrugsChooser")?wardId=@Model.WardID" data-target="#wardChooser">copy from a ward</button>
        <button class="btn btn-link" data-post="@Url.Action("ClearWardDrugs")" data-target="#wardDrugs" data-confirm="Clear the ward's drugs?">clear</button></h4>
    <div class="admin-pick form-inline"><input name="searchtext" class="form-control" placeholder="Filter" />
        <button class="btn btn-default" data-post="@Url.Action("FilterDrugsList")" data-args='{"wardid":@Model.WardID}' data-target="#wardDrugs">Filter</button></div>
    <div id="wardDrugs">@Html.Partial("DrugsList", If(Model.Drugs, New List(Of WardDrug)))</div>
    <div id="wardChooser"></div>
</div>
