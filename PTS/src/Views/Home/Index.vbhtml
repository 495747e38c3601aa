@ModelType List(Of UserView)
@Imports Microsoft.AspNet.Identity
@Code
    ViewBag.Title = "Home"
    Dim identity = CType(User.Identity, System.Security.Claims.ClaimsIdentity)
    Dim widgets = {({"SHOWCOMPLETEDCOUNT", "LoadRxCompletedToday"}), ({"SHOWAVGWAITLASTHOUR", "LoadRxAverageWaitsLastHour"}), ({"SHOWAVGWAITTODAY", "LoadRXAverageWaitsToday"}),
                   ({"SHOWACTIVITYRADAR", "LoadRXActivityRadar"}), ({"SHOWRESPONSIBLE", "LoadResponsiblePharmacists"})}
    ' A report tab holding chosen reports shows their images; without, it lists what its style reads.
    Dim kind = Function(v As UserView) If(Not String.IsNullOrEmpty(v.HomepageTab.ReportList) AndAlso {HomepageTab.TabStyles.Report, HomepageTab.TabStyles.TempReport, HomepageTab.TabStyles.TempActivityReport, HomepageTab.TabStyles.TempCDReport}.Contains(v.HomepageTab.TabStyle), "reports",
                                         If(v.HomepageTab.TabStyle = HomepageTab.TabStyles.TempActivityReport, "events", If(v.HomepageTab.TabStyle = HomepageTab.TabStyles.TempCDReport, "transactions", "prescriptions")))
End Code
<div id="homePage" data-user="@User.Identity.GetUserId()" data-barcode="@User.Identity.GetUserName()">
    <div id="statusMessage"></div>
    <div class="row">
        <div class="col-md-9">
            <form id="searchForm" class="form-inline pull-right">
                <input name="q" class="form-control input-sm" placeholder="Search prescriptions" />
                <select name="noOfDays" class="form-control input-sm"><option>2</option><option>7</option><option>30</option></select>
                <button class="btn btn-default btn-sm"><i class="fa fa-search"></i></button>
            </form>
            <ul class="nav nav-tabs" id="homepageTabs">
                @For Each v In Model
                    @<li class="@(If(v.IsDefault, "active", ""))"><a href="#tab@(v.UserViewID)" data-toggle="tab" data-userview="@v.UserViewID" data-kind="@kind(v)">@v.UserViewDescription <span class="badge" id="count@(v.UserViewID)"></span></a></li>
                Next
            </ul>
            <div id="homeMessage"></div>
            <div id="searchResults"></div>
            <div class="tab-content">
                @For Each v In Model
                    @<div class="tab-pane @(If(v.IsDefault, "active", ""))" id="tab@(v.UserViewID)">
                        <div class="tab-header" id="header@(v.UserViewID)"></div>
                        <a class="small pull-right" href="@Url.Action("PrintDeliveryManifest", "Home", New With {.UserViewID = v.UserViewID})" target="_blank"><i class="fa fa-print"></i> Delivery run sheet</a>
                        <div class="tab-body" id="body@(v.UserViewID)"></div>
                    </div>
                Next
            </div>
        </div>
        <div class="col-md-3">
            <p class="small" id="responsibleNow"></p>
            @For Each w In widgets.Where(Function(x) identity.HasClaim(x(0), "True"))
                @<div data-widget="@Url.Action(w(1), "Home")"></div>
            Next
        </div>
    </div>
</div>
<div id="details" class="modal fade" tabindex="-1"><div class="modal-dialog modal-lg"><div class="modal-content" id="detailsContent"></div></div></div>
<div id="hubStatus" class="text-muted small"></div>
@Section scripts
    @Scripts.Render("~/bundles/signalr", "~/bundles/chart")
    <script src="~/signalr/hubs"></script>
    <script src="~/Scripts/home.js"></script>
    <script>pts.home.init();</script>
End Section
