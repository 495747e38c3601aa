@Imports Microsoft.AspNet.Identity
@ModelType List(Of UserView)
@Code
    ViewBag.Title = "Reports"
End Code
<h2>Reports</h2>
<div class="form-inline" id="reportCentre" data-user="@User.Identity.GetUserId()">
    <select id="reportType" class="form-control">
        <option value="SearchAndReports" data-type="1">Prescriptions</option>
        <option value="ActivityReports" data-type="2">Activities</option>
        @If ViewBag.CDLicence Then
            @<option value="CDReports" data-type="3">CD register</option>
        End If
    </select>
    <select id="userView" class="form-control">
        @For Each v In Model
            @<option value="@v.UserViewID" data-tab="@v.HomepageTabID">@v.UserViewDescription</option>
        Next
    </select>
    <input id="reportSearch" class="form-control" list="reportNames" placeholder="Search reports" autocomplete="off" />
    <datalist id="reportNames"></datalist>
    <button type="button" class="btn btn-default" id="editFilters">Filters</button>
    <button type="button" class="btn btn-default" id="openViewer">Open ticked</button>
    <button type="button" class="btn btn-primary" id="saveAsTab">Save as tab</button>
</div>
<p class="text-success" id="saveAsTabSaved"></p>
<div id="reportsList"></div>
<iframe id="report" style="width:100%;height:600px;border:0"></iframe>
<div id="viewer"></div>
<div id="reportModal" class="modal fade" tabindex="-1"><div class="modal-dialog modal-lg"><div class="modal-content" id="reportModalContent"></div></div></div>
@Section scripts
    <script src="~/Scripts/reports.js"></script>
End Section
