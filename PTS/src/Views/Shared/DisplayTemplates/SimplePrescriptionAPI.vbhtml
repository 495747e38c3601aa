@ModelType SimplePrescriptionAPI
@* One prescription on a homepage tab; LoadPrescription returns it alone to refresh the row. *@
@If Model.TypeDescription IsNot Nothing AndAlso Model.TypeDescription.StartsWith("*") Then
    If Model.TypeDescription = "*Header1*" Then
        @<div class="list-group-item active"><strong>@Model.PatientDescription</strong>
            @If Model.LastActivity.Contains("|") Then
                @<span class="pull-right">Average wait @Model.LastActivity.Split("|"c).Last</span>
            End If
        </div>
    End If
Else
    @<div class="list-group-item prescription" id="prescription@(Model.PrescriptionId)" data-status="@CInt(Model.Status)" style="border-left: 6px solid #@Model.TypeColour">
        @If ViewBag.showGroupCheckboxes = True Then
            @<input type="checkbox" class="select-prescription" value="@Model.PrescriptionId" />
        End If
        <a href="#" data-prescription="@Model.PrescriptionId"><strong>@(If(Model.TicketNumber = "", Model.PrescriptionId.ToString, Model.TicketNumber))</strong></a>
        @Model.PatientDescription <span class="label label-default">@Model.TypeDescription</span>
        <span class="text-muted">@Model.WardDescription &middot; @Model.DispensaryDescription</span>
        @If Model.BagDescription <> "" Then
            @<span class="label label-info"><i class="fa fa-shopping-bag"></i> @Model.BagDescription</span>
        End If
        <span class="label" style="background-color:@Model.RAGColour">@Model.Status.ToString</span>
        @Html.Raw(Model.NoteIcons) @Html.Raw(Model.AttachmentsIcon)
        <span class="pull-right small">@Model.LastActivity</span>
        @If ViewBag.ShowProgressBar = True Then
            @<div class="progress" style="margin:4px 0 0 0;height:6px"><div class="progress-bar" style="width:@(CInt(Model.PercentageOfTarget))%;background-color:@Model.RAGColour"></div></div>
        End If
        @For Each c In Model.ChildPrescriptions
            @Html.Partial("~/Views/Shared/DisplayTemplates/SimplePrescriptionAPI.vbhtml", c)
        Next
    </div>
End If
