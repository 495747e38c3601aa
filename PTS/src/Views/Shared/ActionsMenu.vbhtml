@ModelType ActionsMenu
@* The actions the user may take: booking in, actions on the prescriptions ticked on a homepage tab, and the admin pages. *@
@Code
    Dim claims = Model.editingUser.Claims.ToList
    Dim has = Function(t As String) claims.Any(Function(c) c.ClaimType = t AndAlso c.ClaimValue <> "" AndAlso c.ClaimValue <> "NONE" AndAlso c.ClaimValue <> "False" AndAlso c.ClaimValue <> "0")
    Dim admin = {({"ACTIVITIES", "Activities", "Activities"}), ({"COSTCENTRES", "CostCentres", "Cost centres"}), ({"DISPENSARIES", "Dispensaries", "Dispensaries"}), ({"DRUGS", "Drugs", "Drugs"}),
                 ({"USERVIEWS", "HomepageTabs", "Homepage tabs"}), ({"JOBROLES", "JobRoles", "Job roles"}), ({"NOTES", "Notes", "Notes"}), ({"TYPES", "PrescriptionTypes", "Prescription types"}),
                 ({"REGIMENS", "Regimens", "Regimens"}), ({"WARDS", "Wards", "Wards"}), ({"WARDGROUPS", "WardGroups", "Ward groups"}), ({"BAGS", "Bags", "Bags"}), ({"USERS", "Users", "Users"}),
                 ({"CDREASONSFORAMENDMENT", "CDReasons", "CD reasons for amendment"}), ({"PRINTERS", "Printers", "Printers"}), ({"BARCODESHEETS", "BarcodeSheet", "Barcode sheets"}),
                 ({"REPORT", "SearchAndReports", "Search and reports"}), ({"BOOKIN", "PatientImport", "Patient import"})}
    Dim noteLists = {New With {.Ok = Model.cancelOK, .Name = "Cancel", .List = Model.cancelList}, New With {.Ok = Model.suspendOK, .Name = "Suspend", .List = Model.suspendList},
                     New With {.Ok = Model.errorOK, .Name = "Error", .List = Model.errorList}, New With {.Ok = Model.notesOK, .Name = "Note", .List = Model.otherList},
                     New With {.Ok = Model.collectOK And Model.usingCollection, .Name = "Collect", .List = Model.collectList}, New With {.Ok = Model.deliverOK And Model.usingDelivery, .Name = "Deliver", .List = Model.deliverList}}
End Code
<div class="row" style="padding:10px 0" data-user="@Model.editingUser.Id">
    <div class="col-sm-4">
        @If Model.bookinOK AndAlso Model.prescriptiontypes.Count > 0 Then
            @<h5>Book in</h5>
            For Each t In Model.prescriptiontypes
                @<a class="btn btn-default btn-xs" href="@Url.Action("Index", "BookingIn", New With {.defaultprescriptiontypeId = t.PrescriptionTypeID})">@t.Description</a>
            Next
        End If
        @If Model.nonDefaultDispensaries.Count > 0 OrElse Model.nonDefaultWards.Count > 0 Then
            @<h5>Make default</h5>
            For Each d In Model.nonDefaultDispensaries
                @<a href="#" class="btn btn-default btn-xs" data-action="defaultDispensary" data-id="@d.DispensaryID">@d.Description</a>
            Next
            For Each w In Model.nonDefaultWards
                @<a href="#" class="btn btn-default btn-xs" data-action="defaultDispensary" data-id="@w.WardID">@w.Description</a>
            Next
        End If
        <h5>Other</h5>
        <a href="#" data-action="about">About</a> |
        <a href="@Url.Action("TestScanner", "Home")">Test scanner</a> |
        <a href="@Url.Action("TestDisplay", "Home")">Test display</a>
    </div>
    @If Model.controllerName = "Home" OrElse Model.controllerName = "SearchAndReports" Then
        @<div class="col-sm-4" id="selectedActions">
            <h5>Ticked prescriptions</h5>
            <div class="form-inline">
                @For Each g In noteLists.Where(Function(n) n.Ok AndAlso n.List.Count > 0)
                    @<select class="form-control input-sm multi-note"><option value="">@g.Name...</option>
                        @For Each n In g.List
                            @<option value="@n.NoteID">@n.Text</option>
                        Next
                    </select>
                Next
                @If Model.endOfDayOK Then
                    @<select class="form-control input-sm" id="multiStatus"><option value="">Change status...</option>
                        @For Each s As Prescription.PrescriptionStatus In [Enum].GetValues(GetType(Prescription.PrescriptionStatus))
                            @<option value="@CInt(s)">@s.ToString</option>
                        Next
                    </select>
                End If
                @If Model.changewardOK AndAlso Model.dischargelounges.Count > 0 Then
                    @<select class="form-control input-sm" id="multiWard"><option value="">Move to...</option>
                        @For Each w In Model.dischargelounges
                            @<option value="@w.WardID">@w.Description</option>
                        Next
                    </select>
                End If
                @If Model.bagOK AndAlso Model.bagCount > 0 Then
                    @<button class="btn btn-default btn-sm" data-action="multiUnbag">Remove from bags</button>
                End If
            </div>
        </div>
    End If
    <div class="col-sm-4">
        <h5>Administration</h5>
        @For Each a In admin.Where(Function(x) has(x(0)))
            @<a class="btn btn-link btn-xs" href="/@a(1)">@a(2)</a>
        Next
        @If Model.wardstocklicenceOK Then
            @<h5>@Model.CDRegisterDescription</h5>
            For Each w In Model.wardstockwards
                @<a class="btn btn-link btn-xs" href="@Url.Action("PrintStockList", "WardStock", New With {.WardOrDispensaryID = w.WardID, .isDispensary = False})">@w.Description</a>
            Next
            For Each d In Model.wardstockdispensaries
                @<a class="btn btn-link btn-xs" href="@Url.Action("PrintStockList", "WardStock", New With {.WardOrDispensaryID = d.DispensaryID, .isDispensary = True})">@d.Description</a>
            Next
        End If
    </div>
</div>
