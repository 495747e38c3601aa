@ModelType Prescription
@Imports Microsoft.AspNet.Identity
@Functions
    ' The fields of an entity that Details (POST) copies back; those not edited here go back as they are.
    Shared Function Scalars(t As Type, edited As String()) As IEnumerable(Of Reflection.PropertyInfo)
        Return t.GetProperties().Where(Function(p) p.CanWrite AndAlso p.GetIndexParameters.Length = 0 AndAlso Not edited.Contains(p.Name) AndAlso (p.PropertyType.IsValueType OrElse p.PropertyType Is GetType(String)))
    End Function
    Shared Function Stamp(d As Date?) As String
        Return If(d.HasValue, d.Value.ToString("yyyy-MM-dd HH:mm:ss"), "")
    End Function
End Functions
@Code
    Dim canEdit As Boolean = ViewBag.canedit
    Dim noteGroups = {New With {.Name = "Notes", .List = CType(ViewBag.NotesList, List(Of Note))}, New With {.Name = "Cancel", .List = CType(ViewBag.cancellist, List(Of Note))},
                      New With {.Name = "Suspend", .List = CType(ViewBag.suspendlist, List(Of Note))}, New With {.Name = "Error", .List = CType(ViewBag.errorlist, List(Of Note))},
                      New With {.Name = "Collection", .List = CType(If(ViewBag.usingcollection, ViewBag.collectList, New List(Of Note)), List(Of Note))},
                      New With {.Name = "Delivery", .List = CType(If(ViewBag.usingdelivery, ViewBag.deliverList, New List(Of Note)), List(Of Note))}}
End Code
<div class="modal-header">
    <button type="button" class="close" data-dismiss="modal">&times;</button>
    <h4 class="modal-title">@Model.PrescriptionType.Description @Model.formattedTicketNumber <small>#@Model.PrescriptionID &middot; @Model.Status.ToString &middot; @Model.Dispensary.Description</small></h4>
</div>
<div class="modal-body" id="prescriptionDetails" data-id="@Model.PrescriptionID" data-user="@User.Identity.GetUserId()" data-barcode="@User.Identity.GetUserName()" data-type="@Model.PrescriptionTypeId">
    <div id="detailsMessage"></div>
    <form id="detailsForm">
        @For Each p In Scalars(GetType(Prescription), {"TargetCompletionTime", "TargetDeliveryTime", "RepeatDate", "OriginatingWardId", "PrinterId"})
            @Html.Hidden(p.Name, p.GetValue(Model))
        Next
        <div class="row">
            <div class="col-sm-4 form-group"><label>Requested</label><p class="form-control-static">@Model.Requested</p></div>
            <div class="col-sm-4 form-group"><label>Target completion</label><input class="form-control" name="TargetCompletionTime" value="@Stamp(Model.TargetCompletionTime)" /></div>
            <div class="col-sm-4 form-group"><label>Target delivery</label><input class="form-control" name="TargetDeliveryTime" value="@Stamp(Model.TargetDeliveryTime)" /></div>
            <div class="col-sm-4 form-group"><label>Repeat date</label><input class="form-control" name="RepeatDate" value="@Stamp(Model.RepeatDate)" /></div>
            <div class="col-sm-4 form-group"><label>Originating ward</label>@Html.DropDownList("OriginatingWardId", CType(ViewBag.originatingwards, SelectList), New With {.class = "form-control"})</div>
            <div class="col-sm-4 form-group"><label>Printer</label>@Html.DropDownList("PrinterId", New SelectList(CType(ViewBag.printerlist, List(Of Printer)), "PrinterID", "Description", Model.PrinterId), New With {.class = "form-control"})</div>
        </div>
        @For i = 0 To Model.Patients.Count - 1
            Dim pat = Model.Patients(i)
            Dim prefix = "Patients[" & i & "]."
            @<fieldset class="well well-sm">
                @For Each p In Scalars(GetType(Patient), {"Forename", "FamilyName", "LocalID", "NationalID", "DOB", "Mobile", "EMail", "Address", "NoOfItems", "NoOfItemsDispensed", "CostCentreID"})
                    @Html.Hidden(prefix & p.Name, p.GetValue(pat))
                Next
                <div class="row">
                    <div class="col-sm-3 form-group"><label>Forename</label><input class="form-control" name="@(prefix)Forename" value="@pat.Forename" /></div>
                    <div class="col-sm-3 form-group"><label>Family name</label><input class="form-control" name="@(prefix)FamilyName" value="@pat.FamilyName" /></div>
                    <div class="col-sm-3 form-group"><label>@pat.LocalIDDescription</label><input class="form-control" name="@(prefix)LocalID" value="@pat.LocalID" /></div>
                    <div class="col-sm-3 form-group"><label>@pat.NationalIDDescription</label><input class="form-control" name="@(prefix)NationalID" value="@pat.NationalID" /></div>
                    <div class="col-sm-3 form-group"><label>Date of birth</label><input class="form-control" name="@(prefix)DOB" value="@(If(pat.DOB.HasValue, pat.DOB.Value.ToString("yyyy-MM-dd"), ""))" /></div>
                    <div class="col-sm-3 form-group"><label>Mobile</label><input class="form-control" name="@(prefix)Mobile" value="@pat.Mobile" /></div>
                    <div class="col-sm-3 form-group"><label>E-mail</label><input class="form-control" name="@(prefix)EMail" value="@pat.EMail" /></div>
                    <div class="col-sm-3 form-group"><label>Cost centre</label>@Html.DropDownList(prefix & "CostCentreID", New SelectList(CType(ViewBag.costCentres, SelectList).Items, "CostCentreID", "Description", pat.CostCentreID), "", New With {.class = "form-control"})</div>
                    <div class="col-sm-6 form-group"><label>Address</label><input class="form-control" name="@(prefix)Address" value="@pat.Address" /></div>
                    <div class="col-sm-3 form-group"><label>Items</label><input class="form-control" name="@(prefix)NoOfItems" value="@pat.NoOfItems" /></div>
                    <div class="col-sm-3 form-group"><label>Items dispensed</label><input class="form-control" name="@(prefix)NoOfItemsDispensed" value="@pat.NoOfItemsDispensed" /></div>
                </div>
                <div class="drugs" data-prefix="@(prefix)Drugs" data-patient="@pat.PatientID">
                    @For j = 0 To If(pat.Drugs, New List(Of PatientDrug)).Count - 1
                        @Html.Partial("~/Views/Shared/EditorTemplates/PatientDrug.vbhtml", pat.Drugs(j), New ViewDataDictionary(ViewData) From {{"containerPrefix", prefix & "Drugs[" & j & "]"}})
                    Next
                </div>
                @If canEdit AndAlso Model.PrescriptionType.ShowDrugs <> PrescriptionType.DrugEntry.NoDrug Then
                    @<div class="input-group input-group-sm" style="max-width:300px"><input class="form-control new-drug" placeholder="Drug code" /><span class="input-group-btn"><button type="button" class="btn btn-default" data-action="addDrug">Add drug</button></span></div>
                End If
            </fieldset>
        Next
        @If canEdit Then
            @<button type="button" class="btn btn-primary" data-action="save">Save changes</button>
        End If
    </form>
    <hr />
    <div class="row">
        <div class="col-sm-6 form-group">
            <label>Record activity</label>
            <div class="input-group"><select class="form-control" id="activityId">
                @For Each s In Model.PrescriptionType.PrescriptionTypeScanningSequences.OrderBy(Function(q) q.Sequence)
                    @<option value="@s.ActivityId">@s.Activity.Description</option>
                Next
            </select><span class="input-group-btn"><button class="btn btn-default" data-action="recordEvent">Record</button></span></div>
        </div>
        <div class="col-sm-6 form-group">
            <label>Change status</label>
            <div class="input-group"><select class="form-control" id="newStatus">
                @For Each s As Prescription.PrescriptionStatus In [Enum].GetValues(GetType(Prescription.PrescriptionStatus))
                    @<option value="@CInt(s)" @(If(s = Model.Status, "selected", ""))>@s.ToString</option>
                Next
            </select><span class="input-group-btn"><button class="btn btn-default" data-action="status">Change</button><button class="btn btn-default" data-action="repeatStatus" title="Show the status again on the displays"><i class="fa fa-repeat"></i></button></span></div>
        </div>
        <div class="col-sm-6 form-group">
            <label>Add a note</label>
            <div class="input-group"><select class="form-control" id="noteId">
                @For Each g In noteGroups.Where(Function(n) n.List IsNot Nothing AndAlso n.List.Count > 0)
                    @<optgroup label="@g.Name">
                        @For Each n In g.List
                            @<option value="@n.NoteID">@n.Text</option>
                        Next
                    </optgroup>
                Next
            </select><span class="input-group-btn"><button class="btn btn-default" data-action="note">Add</button></span></div>
        </div>
        <div class="col-sm-6 form-group">
            <label>Move to ward</label>
            <div class="input-group">@Html.DropDownList("wardId", CType(ViewBag.currentwards, SelectList), New With {.class = "form-control", .id = "wardId"})<span class="input-group-btn"><button class="btn btn-default" data-action="ward">Move</button></span></div>
            @For Each w In CType(ViewBag.dischargeLounges, List(Of Ward))
                @<button class="btn btn-link btn-xs" data-action="ward" data-ward="@w.WardID">Move to @w.Description</button>
            Next
        </div>
        @If ViewBag.usingbags = True Then
            @<div class="col-sm-6 form-group">
                <label>Bag @(If(Model.Bag IsNot Nothing, ": " & Model.Bag.Description, ""))</label>
                <div class="input-group">
                    <select class="form-control" id="bagId">
                        @For Each b In If(CType(ViewBag.bags, List(Of Bag)), New List(Of Bag))
                            @<option value="@b.BagID">@Html.Raw(b.Description)</option>
                        Next
                    </select>
                    <span class="input-group-btn"><button class="btn btn-default" data-action="bag" @(If(ViewBag.bags Is Nothing OrElse ViewBag.bags.Count = 0, "disabled", ""))>Add to bag</button>
                        @If Model.BagId.HasValue Then
                            @<button class="btn btn-default" data-action="unbag">Remove from bag</button>
                        End If
                    </span>
                </div>
            </div>
        End If
        @If CType(ViewBag.createtofollowtypes, List(Of PrescriptionType)).Count > 0 Then
            @<div class="col-sm-6 form-group">
                <label>Create to follow</label>
                <div class="input-group">@Html.DropDownList("toFollowTypeId", New SelectList(CType(ViewBag.createtofollowtypes, List(Of PrescriptionType)), "PrescriptionTypeID", "Description"), New With {.class = "form-control", .id = "toFollowTypeId"})<span class="input-group-btn"><button class="btn btn-default" data-action="toFollow">Choose items</button></span></div>
            </div>
        End If
    </div>
    <div id="detailsPrompt"></div>
    @If Model.PrescriptionType.isRegimen Then
        @<h5>Regimen items <button class="btn btn-xs btn-default" data-action="regimenItem">Add</button></h5>
        @<div class="list-group">
            @For Each b In If(CType(ViewBag.Batches, List(Of SimplePrescriptionAPI)), New List(Of SimplePrescriptionAPI))
                @Html.Partial("~/Views/Shared/DisplayTemplates/SimplePrescriptionAPI.vbhtml", b)
            Next
        </div>
    End If
    <h5>Notes</h5>
    <ul class="list-unstyled">
        @For Each n In If(Model.PrescriptionNotes, New List(Of PrescriptionNote)).OrderBy(Function(x) x.DateRecorded)
            @<li><span class="label" style="background-color:#@n.IconColour"><i class="fa @n.Icon"></i> @Html.Raw(n.Text)</span> @n.DateRecorded <span class="text-muted">@(If(n.recordedByUser IsNot Nothing, n.recordedByUser.Name, ""))</span>
                <a href="#" class="text-danger" data-action="deleteNote" data-note="@n.PrescriptionNoteID" title="Delete"><i class="fa fa-times"></i></a></li>
        Next
    </ul>
    <h5>Timeline</h5>
    <ul class="list-unstyled small">
        @For Each t In If(CType(ViewBag.timeline, List(Of TimelineEvent)), New List(Of TimelineEvent))
            @<li><i class="fa @t.Icon" style="color:#@t.IconColour"></i> @t.Started @Html.Raw(t.HeaderText) <span class="text-muted">@Html.Raw(t.DetailText)</span></li>
        Next
    </ul>
    @If Model.PrescriptionChangeAudits.Count > 0 Then
        @<h5>Changes</h5>
        @<table class="table table-condensed small">
            @For Each a In Model.PrescriptionChangeAudits.OrderBy(Function(x) x.DateOfChange)
                @<tr><td>@a.DateOfChange</td><td>@(If(a.User IsNot Nothing, a.User.Name, a.UserID))</td><td>@(a.EntityChanged).@(a.FieldChanged)</td><td>@a.OldValue &rarr; @a.NewValue</td></tr>
            Next
        </table>
    End If
    <h5>Attachments</h5>
    <div id="attachments">@Html.Partial("AttachmentsList", Model.Attachments)</div>
    @If ViewBag.CanDeleteAttachments = True Then
        @<form id="uploadForm" enctype="multipart/form-data" class="form-inline"><input type="hidden" name="PrescriptionID" value="@Model.PrescriptionID" /><input type="file" name="file" class="form-control input-sm" /> <button type="button" class="btn btn-default btn-sm" data-action="upload">Upload</button></form>
    End If
</div>
