@ModelType List(Of WardStockItem)
@Code
    ViewBag.Title = "CD register"
    Dim placeId = Request("WardOrDispensaryID")
    Dim isDispensary = String.Equals(Request("isDispensary"), "true", StringComparison.OrdinalIgnoreCase)
    Dim entryField = If(isDispensary, "DispensaryID", "WardID")
End Code
<div id="wardStock" data-place="@placeId" data-dispensary="@(If(isDispensary, "true", "false"))">
    <h2>@ViewBag.companyname: controlled drug stock list <small>@DateTime.Now.ToString("dd/MM/yyyy HH:mm")</small></h2>
    <p class="hidden-print">
        <button type="button" class="btn btn-default" onclick="window.print()"><i class="fa fa-print"></i> Print</button>
        <button type="button" class="btn btn-default" data-ws-dialog="@Url.Action("Create", New With {.wardIDs = placeId, .isDispensaries = isDispensary})">Add drugs</button>
        <button type="button" class="btn btn-default" data-toggle="modal" data-target="#wsHandover">Key handover</button>
        @If Not isDispensary Then
            @<button type="button" class="btn btn-default" data-ws-dialog="@Url.Action("CreateCDUser", New With {.WardId = placeId})">Create CD user</button>
            @<span id="wsLastHandover" data-url="@Url.Action("LastKeyHandover", New With {.wardid = placeId})"></span>
        End If
        <input id="wsFind" class="form-control" style="display:inline-block;width:auto" placeholder="Find a drug on the list" />
    </p>
    <table class="table table-condensed table-striped">
        <thead>
            <tr><th>Drug</th><th>Stock doses</th><th>Patient own doses</th><th>STL/TTO doses</th><th>Last balance check</th><th class="hidden-print">Can be ordered</th><th class="hidden-print"></th></tr>
        </thead>
        <tbody>
            @For Each item In Model
                Dim checkedOn = item.LastCheckDate
                @<tr data-drug="@item.DrugID">
                    <td>@item.Drug.Description</td>
                    <td>@item.NoOfStockDoses.ToString("0.##")</td>
                    <td>@item.NoOfPatientDoses.ToString("0.##")</td>
                    <td>@item.NoOfTTODoses.ToString("0.##")</td>
                    <td>@(If(checkedOn = Date.MinValue, "-", checkedOn.ToString("dd/MM/yyyy HH:mm")))</td>
                    <td class="hidden-print"><input type="checkbox" data-ws-orderable="@item.WardStockItemID" @(If(item.CanBeOrdered, "checked", "")) /></td>
                    <td class="hidden-print text-nowrap">
                        <button type="button" class="btn btn-xs btn-default" data-ws-dialog="@Url.Action("ShowTransactionHistory", New With {.WardStockItemID = item.WardStockItemID})">History</button>
                        <button type="button" class="btn btn-xs btn-default" data-ws-dialog="@Url.Action("ShowBalanceDialog", New With {.WardStockItemID = item.WardStockItemID})">Balance check</button>
                        <button type="button" class="btn btn-xs btn-primary" data-ws-dialog="@Url.Action("ShowAdministerDialog", New With {.WardStockItemID = item.WardStockItemID})">Transaction</button>
                        <button type="button" class="btn btn-xs btn-danger" data-ws-delete="@item.WardStockItemID">Remove</button>
                    </td>
                </tr>
            Next
        </tbody>
    </table>
</div>
<div id="wsDialog" class="modal fade" tabindex="-1"><div class="modal-dialog modal-lg"><div class="modal-content" id="wsDialogContent"></div></div></div>
<div id="wsHandover" class="modal fade" tabindex="-1"><div class="modal-dialog"><div class="modal-content">
    <form class="ws-form" action="@Url.Action("CDKeyHandoverRegister")" data-ws-json="1">
        <div class="modal-header"><h4 class="modal-title">Key handover</h4></div>
        <div class="modal-body">
            <input type="hidden" name="CDKeyHandoverRegisterEntry.@entryField" value="@placeId" />
            <div class="form-group"><label>Handed over by</label>
                <input class="form-control" data-ws-search="@Url.Action("UserSearch", New With {.permission = "CDKEYHANDOVER"})" data-ws-values="INSTIGATE,BOTH,SELF" data-ws-target="#wsGiver" placeholder="Search by name" />
                <select class="form-control" id="wsGiver" name="giverID" data-ws-copy="CDKeyHandoverRegisterEntry.GiverID"></select>
                <input type="hidden" name="CDKeyHandoverRegisterEntry.GiverID" />
                <input class="form-control" type="password" name="giverPassword" placeholder="Password" /></div>
            <div class="form-group"><label>Received by</label>
                <input class="form-control" data-ws-search="@Url.Action("UserSearch", New With {.permission = "CDKEYHANDOVER"})" data-ws-values="WITNESS,BOTH,SELF" data-ws-target="#wsRecipient" placeholder="Search by name" />
                <select class="form-control" id="wsRecipient" name="recipientID" data-ws-copy="CDKeyHandoverRegisterEntry.RecipientID"></select>
                <input type="hidden" name="CDKeyHandoverRegisterEntry.RecipientID" />
                <input class="form-control" type="password" name="recipientPassword" placeholder="Password" /></div>
            <label>Balance check at handover</label>
            @For Each item In Model
                @<div class="checkbox"><label><input type="checkbox" name="BalanceCheckWardStockItemIDs" value="@item.WardStockItemID" /> @item.Drug.Description</label></div>
            Next
            <p class="ws-message text-danger"></p>
        </div>
        <div class="modal-footer"><button type="submit" class="btn btn-primary">Record handover</button></div>
    </form>
</div></div></div>
@Section scripts
    <script src="~/Scripts/wardstock.js"></script>
End Section
