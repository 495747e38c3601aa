<div class="modal-header"><button type="button" class="close" data-dismiss="modal">&times;</button><h4 class="modal-title">About @PTS.My.Resources.DisplayResources.AppTitle</h4></div>
<div class="modal-body">
    <p>@ViewData("Organisation")</p>
    <p>Version @ViewData("PTSVersion") &middot; signed in as @ViewData("LoggedOnUser")</p>
    @If ViewData("ContactDetails") <> "" Then
        @<p><strong>Pharmacy contacts</strong><br />@Html.Raw(ViewData("ContactDetails"))</p>
    End If
    @If ViewData("IsSupportContact") = "True" Then
        @Html.Raw(ViewData("SupportResponse"))
    End If
    @If ViewData("changelogtext") IsNot Nothing Then
        @<h5>Changes</h5>
        @<div style="max-height:300px;overflow:auto">@Html.Raw(ViewData("changelogtext"))</div>
    End If
</div>
