@ModelType List(Of UserView)
@Code
    ViewBag.Title = "Home"
End Code
<ul class="nav nav-tabs" id="homepageTabs">
    @For Each v In Model
        @<li class="@(If(v.IsDefault, "active", ""))"><a href="#tab@(v.UserViewID)" data-toggle="tab" data-userview="@v.UserViewID" data-events="@(If(v.HomepageTab.TabStyle = HomepageTab.TabStyles.pStyleEventsList, "1", "0"))">@v.UserViewDescription <span class="badge" id="count@(v.UserViewID)"></span></a></li>
    Next
</ul>
<div class="tab-content">
    @For Each v In Model
        @<div class="tab-pane @(If(v.IsDefault, "active", ""))" id="tab@(v.UserViewID)">
            <div class="tab-header" id="header@(v.UserViewID)"></div>
            <div class="tab-body" id="body@(v.UserViewID)"></div>
        </div>
    Next
</div>
<div id="details" class="modal fade" tabindex="-1"><div class="modal-dialog modal-lg"><div class="modal-content" id="detailsContent"></div></div></div>
<div id="hubStatus" class="text-muted small"></div>
@Section scripts
    @Scripts.Render("~/bundles/signalr")
    <script src="~/signalr/hubs"></script>
    <script>pts.home.init();</script>
End Section
