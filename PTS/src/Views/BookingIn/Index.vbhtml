@ModelType BookingInViewModel
@Code
    ' The actions return this view as a partial: a page when opened, the form alone when the page's script rebuilds it.
    If Not Request.IsAjaxRequest() Then Layout = "~/Views/Shared/_Layout.vbhtml"
    ViewBag.Title = "Booking in"
    Dim dt = Function(d As Date) d.ToString("yyyy-MM-ddTHH:mm")
End Code
<div id="bookingIn">
<form id="bookingInForm" method="post" action="@Url.Action("Index", "BookingIn")" data-doseunits="@ViewBag.ShowDoseUnits" data-dosefrequency="@ViewBag.ShowDoseFrequency">
    <input type="hidden" name="BookingInViewModelID" value="@Model.BookingInViewModelID" />
    <input type="hidden" name="originalPrescriptionTypeId" value="@Model.PrescriptionTypeId" />
    <input type="hidden" name="RepeatedPrescriptionId" value="@Model.RepeatedPrescriptionId" />
    <input type="hidden" name="isRegimin" value="@Model.isRegimin.ToString" />
    <input type="hidden" name="requiresPassword" value="@Model.requiresPassword.ToString" />
    <input type="hidden" name="ShowRequestedDateTime" value="@Model.ShowRequestedDateTime.ToString" />
    <input type="hidden" name="DefaultBarcodeType" id="DefaultBarcodeType" value="@CInt(Model.DefaultBarcodeType)" />
    <input type="hidden" name="StartedDateTime" value="@dt(Model.StartedDateTime)" />
    <input type="hidden" name="DeliveredByDateTime" value="@dt(Model.DeliveredByDateTime)" />
    @If Model.RepeatDate.HasValue Then
        @<input type="hidden" name="RepeatDate" value="@dt(Model.RepeatDate.Value)" />
    End If
    <div class="row">
        <div class="col-md-3 form-group"><label>Dispensary</label>@Html.DropDownList("DispensaryId", CType(ViewBag.Dispensaries, SelectList), New With {.class = "form-control", .data_rebuild = "DispensaryChanged"})</div>
        <div class="col-md-3 form-group"><label>Type</label>@Html.DropDownList("PrescriptionTypeId", CType(ViewBag.PrescriptionTypes, SelectList), "", New With {.class = "form-control", .data_rebuild = "PrescriptionTypeChanged"})</div>
        <div class="col-md-3 form-group"><label>Ward</label>@Html.DropDownList("WardId", CType(ViewBag.Wards, SelectList), New With {.class = "form-control"})</div>
        <div class="col-md-3 form-group"><label>Printer</label>@Html.DropDownList("PrinterId", CType(ViewBag.Printers, SelectList), "", New With {.class = "form-control"})</div>
    </div>
    <div class="row">
        <div class="col-md-3 form-group"><label>Booked in by</label>@Html.DropDownList("UserId", CType(ViewBag.Users, SelectList), New With {.class = "form-control"})</div>
        @If Model.requiresPassword Then
            @<div class="col-md-3 form-group"><label>Password</label><input type="password" name="Password" class="form-control" autocomplete="off" /></div>
        End If
        <div class="col-md-3 form-group">
            <label>Start</label>
            <select name="StartType" id="StartType" class="form-control">
                <option value="0" @(If(Model.StartType = BookingInViewModel.StartTypes.Bookin, "selected", ""))>Book in</option>
                <option value="1" @(If(Model.StartType = BookingInViewModel.StartTypes.BookinAndStart, "selected", ""))>Book in and start</option>
            </select>
        </div>
        <div class="col-md-3 form-group" @(If(Model.ShowRequestedDateTime, "", "hidden"))><label>Requested</label><input type="datetime-local" name="RequestedDateTime" value="@dt(Model.RequestedDateTime)" class="form-control" /></div>
        <div class="col-md-3 form-group"><label>Required by</label><input type="datetime-local" name="RequiredByDateTime" value="@dt(Model.RequiredByDateTime)" class="form-control" @(If(CStr(ViewBag.amendTargetTime) = "True", "", "readonly")) /></div>
    </div>

    <div id="patients">
        @If Model.Patients IsNot Nothing Then
            For Each p In Model.Patients
                @Html.Partial("~/Views/Shared/EditorTemplates/PatientViewmodel.vbhtml", p)
            Next
        End If
    </div>
    @If Model.Patients IsNot Nothing AndAlso Model.Patients.Count > 0 AndAlso Model.Patients(0).ShowPatientNo Then
        @<button type="button" class="btn btn-default" id="addPatient">Add patient</button>
    End If

    @If Model.isRegimin Then
        @<fieldset>
            <legend>Regimen</legend>
            <div class="form-group">@Html.DropDownList("selectedRegimenID", CType(ViewBag.Regimens, SelectList), "", New With {.class = "form-control", .data_rebuild = "RegimenChanged"})</div>
            <div id="batches">@Html.Partial("~/Views/Shared/RegimenItemViewmodelList.vbhtml", If(Model.Batches, New List(Of RegimenItemViewModel)))</div>
            <div class="row" id="newBatch">
                <div class="col-md-3">@Html.DropDownList("batchType", CType(ViewBag.BatchTypes, SelectList), "", New With {.class = "form-control"})</div>
                <div class="col-md-3"><input class="form-control drug-search" data-target="#batchDrug" placeholder="Find a drug" /><select id="batchDrug" class="form-control"></select></div>
                <div class="col-md-2"><input type="number" step="any" id="batchDoses" class="form-control" value="1" placeholder="Doses" /></div>
                <div class="col-md-3"><input type="datetime-local" id="batchRequested" class="form-control" value="@dt(Model.RequestedDateTime)" /></div>
                <div class="col-md-1"><button type="button" class="btn btn-default" id="addBatch">Add</button></div>
            </div>
        </fieldset>
    End If

    <fieldset>
        <legend>Notes</legend>
        <div id="notes">
            @If Model.Notes IsNot Nothing Then
                For Each n In Model.Notes
                    @Html.Partial("~/Views/Shared/EditorTemplates/NoteViewmodel.vbhtml", n)
                Next
            End If
        </div>
        @If CStr(ViewBag.createNotes) = "True" Then
            @<div class="row">
                @For Each list In {ViewBag.NotesList, ViewBag.Suspendlist}
                    If list IsNot Nothing Then
                        @<div class="col-md-4 form-group"><div class="input-group">
                            <select class="form-control note-choice"><option value=""></option>
                                @For Each n As Note In list
                                    @<option value="@n.NoteID">@n.AbbreviatedText</option>
                                Next
                            </select>
                            <span class="input-group-btn"><button type="button" class="btn btn-default add-note">Add note</button></span>
                        </div></div>
                    End If
                Next
            </div>
        End If
    </fieldset>
    @If CStr(ViewBag.ContactDetails) <> "" Then
        @<div class="alert alert-info">@Html.Raw(ViewBag.ContactDetails)</div>
    End If
    <button type="submit" class="btn btn-primary" id="bookIn">Book in</button>
</form>
@If ViewBag.printingPrescriptionId IsNot Nothing AndAlso CStr(ViewBag.printingPrinterPath).ToUpper = "LOCAL" Then
    @<iframe id="labelFrame" class="hidden" src="@Url.Action("LocalPrint", "Label", New With {.LabelType = CInt(Label.LabelTypes.PrescriptionLabel), .LabelIds = ViewBag.printingPrescriptionId, .PrinterId = ViewBag.printingPrinterId, .UseQRCode = (CInt(ViewBag.printingBarcodeType) = BookingInViewModel.BarcodeTypes.QR)})" onload="this.contentWindow.print()"></iframe>
End If
@If ViewBag.attachmentPrescriptionId IsNot Nothing AndAlso ViewBag.canAttach Then
    @<p class="text-muted">Booked in: @ViewBag.attachmentPrescriptionId</p>
End If
@If ViewBag.Notification IsNot Nothing Then
    @<script>$(function () { @Html.Raw(ViewBag.Notification) });</script>
End If
</div>
@Section scripts
    <link rel="stylesheet" href="~/node_modules/pnotify/dist/pnotify.css" />
    <link rel="stylesheet" href="~/node_modules/pnotify/dist/pnotify.buttons.css" />
    <script src="~/node_modules/pnotify/dist/pnotify.js"></script>
    <script src="~/node_modules/pnotify/dist/pnotify.buttons.js"></script>
    <script src="~/Scripts/bookingin.js"></script>
End Section
