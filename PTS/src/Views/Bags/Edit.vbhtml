@ModelType Bag
@Code
    ViewBag.bagID = Model.BagID
    Dim types = If(Model.PrescriptionTypes, New List(Of PrescriptionType))
    Dim moreWards As Boolean = ViewBag.noOfWards > Model.Wards.Count, moreTypes As Boolean = ViewBag.noOftypes > types.Count
End Code
<div data-args='{"bagId":@Model.BagID}'>
    @Using Html.BeginForm("Edit", "Bags", FormMethod.Post, New With {.class = "admin-form"})
        @Html.ValidationSummary()
        @Html.HiddenFor(Function(m) m.BagID)
        @Html.HiddenFor(Function(m) m.Disposable)
        @<div class="form-group"><label>Description</label> @Html.TextBoxFor(Function(m) m.Description, New With {.class = "form-control"})</div>
        @<div class="form-group"><label>Type description</label> @Html.TextBoxFor(Function(m) m.TypeDescription, New With {.class = "form-control"})</div>
        @<button type="submit" class="btn btn-primary">Save</button>
        @If ViewBag.canDelete Then
            @<button class="btn btn-danger" data-post="@Url.Action("Delete")" data-args='{"id":@Model.BagID}' data-confirm="Delete this bag?" data-then="none">Delete</button>
        End If
    End Using
    <h4>Wards
        @If moreWards Then
            @<button class="btn btn-link" data-get="@Url.Action("GetBagWardsChooser")?bagId=@Model.BagID" data-target="#bagChooser">add</button>
        End If
    </h4>
    <div id="bagWards">@Html.Partial("WardsList", Model.Wards)</div>
    <h4>Prescription types
        @If moreTypes Then
            @<button class="btn btn-link" data-get="@Url.Action("GetBagTypesChooser")?bagId=@Model.BagID" data-target="#bagChooser">add</button>
        End If
    </h4>
    <div id="bagTypes">@Html.Partial("TypesList", types)</div>
    <div id="bagChooser"></div>
</div>
