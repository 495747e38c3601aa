@Code
    ViewBag.Title = "Test display"
End Code
<h2>@ViewBag.Title</h2>
<p class="text-muted">Shows each message the live hub sends to your dispensaries.</p>
<ul id="hubLog" class="list-unstyled"></ul>
@Section scripts
    @Scripts.Render("~/bundles/signalr")
    <script src="~/signalr/hubs"></script>
    <script src="~/Scripts/home.js"></script>
    <script>pts.home.hub(function (name, r) { $('#hubLog').prepend($('<li>').text(new Date().toLocaleTimeString() + ' ' + name + ': ' + (r.ResponseText || '') + (r.Prescription ? ' (' + r.Prescription.PrescriptionId + ')' : ''))); });</script>
End Section
