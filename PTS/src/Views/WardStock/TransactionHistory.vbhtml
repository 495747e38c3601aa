@ModelType PagedList.IPagedList(Of WardStockTransaction)
@Imports PagedList.Mvc
@Code
    Dim item = CType(ViewBag.ParentWardStockItem, WardStockItem)
End Code
<div class="modal-header"><button type="button" class="close" data-dismiss="modal">&times;</button><h4 class="modal-title">Transactions: @item.Drug.Description</h4></div>
<div class="modal-body">
    <p>Stock doses @item.NoOfStockDoses.ToString("0.##"), patient own doses @item.NoOfPatientDoses.ToString("0.##"), STL/TTO doses @item.NoOfTTODoses.ToString("0.##").</p>
    @For Each held In {New With {.Title = "Patient own doses held", .List = CType(ViewBag.PatientStock, IEnumerable(Of KeyValuePair(Of String, Decimal)))},
                       New With {.Title = "STL/TTO doses held", .List = CType(ViewBag.TTOStock, IEnumerable(Of KeyValuePair(Of String, Decimal)))}}
        If held.List IsNot Nothing AndAlso held.List.Any() Then
            @<p><strong>@held.Title:</strong> @String.Join(", ", held.List.Select(Function(p) p.Key & " " & p.Value.ToString("0.##")))</p>
        End If
    Next
    <table class="table table-condensed">
        <thead><tr><th>Date</th><th>Transaction</th><th>Stock</th><th>Patient own</th><th>STL/TTO</th><th>Running total</th><th>Patient</th><th>Requisition / supplier</th><th>By</th><th>Witness</th><th>Notes</th><th></th></tr></thead>
        <tbody>
            @For Each t In Model
                @<tr>
                    <td>@t.TransactionDate.ToString("dd/MM/yyyy HH:mm")</td>
                    <td>@PTS.Controllers.PTSShared.GetDisplayName(t.TransactionType)</td>
                    <td>@t.NoOfStockDoses</td>
                    <td>@t.NoOfPatientDoses</td>
                    <td>@t.NoOfTTODoses</td>
                    <td>@t.RunningTotal.ToString("0.##")</td>
                    <td>@t.PatientName @t.PatientID</td>
                    <td>@t.RequisitionNumber @t.Supplier @(If(t.Ward IsNot Nothing, t.Ward.Description, ""))</td>
                    <td>@(If(t.Instigator IsNot Nothing, t.Instigator.Name, t.InstigatorID))</td>
                    <td>@(If(t.Witness IsNot Nothing, t.Witness.Name, ""))</td>
                    <td>@(If(t.CDReasonForAmendment IsNot Nothing, t.CDReasonForAmendment.Description & " ", ""))@Html.Raw(HttpUtility.HtmlEncode(HttpUtility.HtmlDecode(If(t.ReasonNotes, ""))).Replace("&lt;br/&gt;", "<br/>"))</td>
                    <td><button type="button" class="btn btn-xs btn-default" data-ws-dialog="@Url.Action("ShowCollectDialog", New With {.WardStockTransactionID = t.WardStockTransactionID})">Collection</button></td>
                </tr>
            Next
        </tbody>
    </table>
    @Html.PagedListPager(Model, Function(p) Url.Action("ShowTransactionHistory", New With {.WardStockItemID = item.WardStockItemID, .Page = p}))
</div>
