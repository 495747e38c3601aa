@ModelType PrescriptionType
@Code
    Dim id = Model.PrescriptionTypeID
    ViewBag.PrescriptionTypeId = id
    ViewBag.maxsequence = If(Model.PrescriptionTypeScanningSequences, New List(Of PrescriptionTypeScanningSequence)).Count
End Code
@Using Html.BeginForm("Edit", "PrescriptionTypes", FormMethod.Post)
    @Html.AntiForgeryToken()
    @Html.ValidationSummary(False, "", New With {.class = "text-danger"})
    @Html.HiddenFor(Function(m) m.PrescriptionTypeID)
    For Each f In {"Description", "Abbreviation", "ItemsDescription", "Colour", "TargetCompletionMins", "TargetDeliveryMins", "AmberNumber", "PrintLabels", "PrintTickets", "NoOfPatientsForBookingIn", "RestartDays", "RepeatFrequency", "dispensaryCloseNotesDelay", "ApplicableSchedules", "PrintLabelStatus"}
        @<div class="form-group">@Html.Label(f) @Html.TextBox(f, Nothing, New With {.class = "form-control"})</div>
    Next
    @<div class="form-group">@Html.Label("LabelStyle") <select name="LabelStyle" class="form-control">
        <option value="0">@PTS.Controllers.PTSShared.GetDisplayName(PrescriptionType.LabelStyles.Normal)</option>
        @For Each s As SelectListItem In ViewBag.labelStyleList
            @<option value="@s.Value" selected="@(s.Value = CInt(Model.LabelStyle).ToString())">@s.Text</option>
        Next
    </select></div>
    @<div class="form-group">@Html.Label("DrugSourceList") @Html.DropDownList("DrugSourceList", CType(ViewBag.mydrugSourceList, IEnumerable(Of SelectListItem)), New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.Label("PublicStatusCheckSecurityField") @Html.DropDownList("PublicStatusCheckSecurityField", CType(ViewBag.PublicStatusCheckSecurityFields, SelectList), New With {.class = "form-control"})</div>
    For Each f In {"ShowDrugs", "DrugStockType", "AmberMethod", "EPrescribeStartType", "ReprintLabelPrinter"}
        @<div class="form-group">@Html.Label(f) @Html.DropDownList(f, EnumHelper.GetSelectList(ViewData.ModelMetadata.Properties.First(Function(p) p.PropertyName = f).ModelType), New With {.class = "form-control"})</div>
    Next
    For Each f In {"Active", "RecordCollection", "RecordDelivery", "SplitMultiplePatients", "ShowNationalID", "ShowLocalID", "ShowVisitNumber", "ShowTitle", "ShowForename", "ShowFamilyname", "ShowGender", "ShowDOB", "ShowMobile", "ShowEMail", "ShowAddress", "ShowDoseUnits", "ShowDoseFrequency", "ShowRequestedDateTime", "ShowCostCentres", "SendHL7StatusChangeMessages", "SendHL7ActivityChangeMessages", "ShowOnHomepageStats", "RecalculateTargetCompletionTimeOnStart", "isRegimen", "requiresPassword", "RenrarioIntegration", "ExcludeFromGroupCollection"}
        @<div class="checkbox"><label>@Html.CheckBox(f) @Html.DisplayName(f)</label></div>
    Next
    @<h4>Job role permissions</h4>
    For i = 0 To Model.PrescriptionTypeRolePermissions.Count - 1
        Dim p = Model.PrescriptionTypeRolePermissions(i)
        @<div class="row"><label class="col-sm-6">@(If(p.JobRole Is Nothing, p.JobRoleID.ToString(), p.JobRole.Description))</label>
            <div class="col-sm-6">@Html.Hidden("PrescriptionTypeRolePermissions[" & i & "].PrescriptionTypeRolePermissionID", p.PrescriptionTypeRolePermissionID) @Html.Hidden("PrescriptionTypeRolePermissions[" & i & "].PrescriptionTypeID", p.PrescriptionTypeID) @Html.Hidden("PrescriptionTypeRolePermissions[" & i & "].JobRoleID", p.JobRoleID)
            @Html.DropDownList("PrescriptionTypeRolePermissions[" & i & "].Permission", EnumHelper.GetSelectList(GetType(PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions), p.Permission), New With {.class = "form-control input-sm"})</div></div>
    Next
    @<button type="submit" class="btn btn-primary">Save</button>
    If ViewBag.canDelete Then
        @<button type="button" class="btn btn-danger" data-url="/PrescriptionTypes/Delete" data-params='{"id":@id}' data-confirm="Delete this prescription type?" data-clear="1">Delete</button>
    End If
End Using
<h4>Scanning sequence</h4>
<div id="ptSequences" data-check="/PrescriptionTypes/CanAddActivityToSequence?prescriptionTypeId=@id" data-shows="#ptSequenceAdd">@Html.Partial("ScanningSequencesList", If(Model.PrescriptionTypeScanningSequences, New List(Of PrescriptionTypeScanningSequence)).OrderBy(Function(s) s.Sequence).ToList())</div>
<div id="ptSequenceAdd" style="@(If(ViewBag.canAddToScanningSequence, "", "display:none"))">
    <button type="button" class="btn btn-default btn-sm" data-url="/PrescriptionTypes/GetPrescriptionTypeScanningSequencesChooser?prescriptionTypeId=@id" data-method="GET" data-target="#ptSequenceChooser">Choose activity...</button>
    <div id="ptSequenceChooser"></div>
    <div class="form-inline"><label>Sequence</label> @Html.TextBox("sequence", ViewBag.maxsequence + 1, New With {.class = "form-control input-sm", .size = 3})
        <label class="checkbox-inline">@Html.CheckBox("isOptional", False) Optional</label> <label class="checkbox-inline">@Html.CheckBox("ePrescribeCutOff", False) E-prescribing cut-off</label></div>
    <button type="button" class="btn btn-default btn-sm" data-url="/PrescriptionTypes/AddActivityToSequence" data-params='{"prescriptionTypeId":@id}' data-inputs="#ptSequenceAdd" data-target="#ptSequences">Add to sequence</button>
</div>
<h4>Dispensaries</h4>
<div id="ptDispensaries">@Html.Partial("PrescriptionTypeDispensariesList", If(Model.Dispensaries, New List(Of Dispensary)))</div>
<div id="ptDispensaryAdd">
    <button type="button" class="btn btn-default btn-sm" data-url="/PrescriptionTypes/GetPrescriptionTypeDispensariesChooser?prescriptionTypeId=@id" data-method="GET" data-target="#ptDispensaryChooser">Choose dispensary...</button>
    <div id="ptDispensaryChooser"></div>
    <div id="ptPrinters"></div>
    <input type="hidden" name="printerId" value="0" />
    <button type="button" class="btn btn-default btn-sm" data-url="/PrescriptionTypes/AddDispensaryToPrescriptionType" data-params='{"prescriptionTypeId":@id}' data-inputs="#ptDispensaryAdd" data-target="#ptDispensaries">Add dispensary</button>
</div>
<h4>Notes</h4>
<div id="ptNotes">@Html.Partial("PrescriptionTypeNotesList", If(Model.PrescriptionTypeNotes, New List(Of PrescriptionTypeNote)))</div>
<div id="ptNoteAdd">
    <button type="button" class="btn btn-default btn-sm" data-url="/PrescriptionTypes/GetPrescriptionTypeNotesChooser?prescriptionTypeId=@id&amp;recordCollection=@Model.RecordCollection&amp;recordDelivery=@Model.RecordDelivery" data-method="GET" data-target="#ptNoteChooser">Choose note...</button>
    <div id="ptNoteChooser"></div>
    <button type="button" class="btn btn-default btn-sm" data-url="/PrescriptionTypes/AddNoteToPrescriptionType" data-params='{"prescriptionTypeId":@id}' data-inputs="#ptNoteAdd" data-target="#ptNotes">Add note</button>
</div>
<h4>E-prescribing order types</h4>
<div id="ptEPrescribe">@Html.Partial("EPrescribeList", If(Model.EPrescribeOrderTypeMappings, New List(Of EPrescribeOrderTypeMapping)))</div>
<div id="ptEPrescribeAdd">
    <button type="button" class="btn btn-default btn-sm" data-url="/PrescriptionTypes/GetEPrescribeChooser" data-method="GET" data-target="#ptEPrescribeChooser">New mapping...</button>
    <div id="ptEPrescribeChooser"></div>
    <button type="button" class="btn btn-default btn-sm" data-url="/PrescriptionTypes/AddEPrescribeMappingToPrescriptionType" data-params='{"prescriptionTypeId":@id}' data-inputs="#ptEPrescribeAdd" data-target="#ptEPrescribe">Add mapping</button>
</div>
