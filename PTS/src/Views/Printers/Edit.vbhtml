@ModelType Printer
<div data-args='{"printerId":@Model.PrinterID}' data-self="@Url.Action("Edit", "Printers")?id=@Model.PrinterID">
    <h3>@Model.Description</h3>
    @Using Html.BeginForm("Edit", "Printers", FormMethod.Post, New With {.class = "labels-form"})
        @Html.AntiForgeryToken()
        @Html.HiddenFor(Function(m) m.PrinterID)
        @Html.ValidationSummary(True)
        @<div class="form-group">
            @Html.LabelFor(Function(m) m.Description)
            @Html.TextBoxFor(Function(m) m.Description, New With {.class = "form-control"})
            @Html.ValidationMessageFor(Function(m) m.Description)
        </div>
        @<div class="form-group">
            @Html.LabelFor(Function(m) m.Path)
            @Html.TextBoxFor(Function(m) m.Path, New With {.class = "form-control"})
            @Html.ValidationMessageFor(Function(m) m.Path)
        </div>
        @<button type="submit" class="btn btn-primary">Save</button>
        If ViewBag.CanDelete Then
            @<button type="button" class="btn btn-danger" data-post="@Url.Action("Delete", "Printers")" data-args='{"id":@Model.PrinterID}' data-confirm="Delete this printer?" data-then="">Delete</button>
        End If
    End Using
    <h4>@PTS.My.Resources.DisplayResources.Dispensary</h4>
    <div id="printerDispensaries">@Html.Partial("DispensariesList", If(Model.DispensaryPrinters, New List(Of DispensaryPrinter)))</div>
    <button class="btn btn-default" data-get="@Url.Action("GetDispensariesChooser", "Printers")?printerId=@Model.PrinterID&amp;ShowPath=false" data-target="#printerChooser">Add dispensaries</button>
    <div id="printerChooser"></div>
</div>
