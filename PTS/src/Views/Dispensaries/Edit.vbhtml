@ModelType Dispensary
@Code
    Dim fields = {"Description", "ContactInformation", "EPrescribingID", "ClearBookedInBy", "DuplicateCheckDuration", "UseQRCodes", "TicketNumberFormat", "TicketNumberResetDuration", "TicketNumberStart", "TicketNumbersSpanTypes",
        "MinimumWait", "AvgWaitLastHourOnly", "ShowResponsiblePharmacist", "ShowOnLogin", "CollectionStatusIncomplete", "CollectionStatusReady", "CollectionStatusFlagged",
        "MondayOpeningTime", "MondayClosingTime", "TuesdayOpeningTime", "TuesdayClosingTime", "WednesdayOpeningTime", "WednesdayClosingTime", "ThursdayOpeningTime", "ThursdayClosingTime",
        "FridayOpeningTime", "FridayClosingTime", "SaturdayOpeningTime", "SaturdayClosingTime", "SundayOpeningTime", "SundayClosingTime", "BalanceCheckInterval"}
    Dim cd As Boolean = ViewBag.UsingCDRegister = "True"
End Code
<div data-args='{"dispensaryId":@Model.DispensaryID}'>
    @Using Html.BeginForm("Edit", "Dispensaries", FormMethod.Post, New With {.class = "admin-form"})
        @Html.AntiForgeryToken()
        @Html.ValidationSummary()
        @Html.HiddenFor(Function(m) m.DispensaryID)
        @For Each f In fields
            @<div class="form-group">@Html.Label(f) @Html.Editor(f, New With {.htmlAttributes = New With {.class = "form-control"}})</div>
        Next
        @<div class="form-group">@Html.LabelFor(Function(m) m.DefaultEPrescribingUserID) @Html.DropDownListFor(Function(m) m.DefaultEPrescribingUserID, DirectCast(ViewBag.Users, SelectList), "", New With {.class = "form-control"})</div>
        @<div class="form-group">@Html.LabelFor(Function(m) m.DefaultEPrescribingPrescriptionTypeID) @Html.DropDownListFor(Function(m) m.DefaultEPrescribingPrescriptionTypeID, DirectCast(ViewBag.PrescriptionTypes, SelectList), "", New With {.class = "form-control"})</div>
        @<div class="form-group">@Html.LabelFor(Function(m) m.DispensaryClosingActivityID) @Html.DropDownListFor(Function(m) m.DispensaryClosingActivityID, DirectCast(ViewBag.Activities, SelectList), "", New With {.class = "form-control"})</div>
        @If cd Then
            @<div class="checkbox"><label>@Html.CheckBoxFor(Function(m) m.UsingCDKeyHandovers) @Html.DisplayNameFor(Function(m) m.UsingCDKeyHandovers)</label></div>
        Else
            @Html.HiddenFor(Function(m) m.UsingCDKeyHandovers)
        End If
        @<button type="submit" class="btn btn-primary">Save</button>
        @If ViewBag.canDelete Then
            @<button class="btn btn-danger" data-post="@Url.Action("Delete")" data-args='{"id":@Model.DispensaryID}' data-confirm="Delete this dispensary?" data-then="none">Delete</button>
        End If
    End Using
    <h4>Printers <button class="btn btn-link" data-get="@Url.Action("GetDispensaryPrintersChooser")?dispensaryId=@Model.DispensaryID" data-target="#dispChooser">add</button></h4>
    <div id="dispPrinters">@Html.Partial("PrintersList", Model.DispensaryPrinters)</div>
    <h4>Prescription types <button class="btn btn-link" data-get="@Url.Action("GetDispensaryPrescriptionTypesChooser")?dispensaryId=@Model.DispensaryID" data-target="#dispChooser">add</button></h4>
    <div id="dispTypes">@Html.Partial("PrescriptionTypesList", Model.PrescriptionTypes)</div>
    <h4>Wards <button class="btn btn-link" data-get="@Url.Action("GetDispensaryWardsChooser")?dispensaryId=@Model.DispensaryID" data-target="#dispChooser">add</button></h4>
    <div id="dispWards">@Html.Partial("WardsList", Model.Wards)</div>
    <h4>Users <button class="btn btn-link" data-get="@Url.Action("GetDispensaryUsersChooser")?dispensaryId=@Model.DispensaryID" data-target="#dispChooser">add</button></h4>
    <div id="dispUsers">@Html.Partial("UsersList", Model.UserDispensaries)</div>
    <h4>Bank holidays <button class="btn btn-link" data-get="@Url.Action("GetDispensaryBankHolidayChooser")?dispensaryId=@Model.DispensaryID" data-target="#dispChooser">add</button></h4>
    <div id="dispHolidays">@Html.Partial("BankHolidaysList", If(Model.BankHolidays, New List(Of DispensaryBankHoliday)))</div>
    <h4>Drugs <button class="btn btn-link" data-get="@Url.Action("GetDispensaryDrugsChooser")?dispensaryId=@Model.DispensaryID" data-target="#dispChooser">add</button></h4>
    <div class="admin-pick form-inline"><input name="searchtext" class="form-control" placeholder="Filter" />
        <button class="btn btn-default" data-post="@Url.Action("FilterDrugsList")" data-args='{"dispensaryid":@Model.DispensaryID}' data-target="#dispDrugs">Filter</button></div>
    <div id="dispDrugs">@Html.Partial("DrugsList", If(Model.Drugs, New List(Of DispensaryDrug)))</div>
    <div id="dispChooser"></div>
</div>
