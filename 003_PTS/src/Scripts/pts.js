// Page script of the PTS site: the actions menu, the homepage tabs and the live hub.
var pts = {
    actionsMenu: function () {
        var menu = $('#actionsMenu');
        if (menu.length) menu.load('/Home/loadActionsMenu', { Controller: menu.data('controller') });
    },
    home: {
        loadTab: function (link) {
            var id = $(link).data('userview');
            $('#header' + id).load('/Home/LoadHeader', { userViewID: id });
            $('#body' + id).load($(link).data('events') == 1 ? '/Home/LoadEvents' : '/Home/LoadPrescriptions', { userViewID: id }, function (response, status) {
                if (status === 'error') $('#body' + id).html('<p class="text-muted">No prescriptions to show.</p>');
            });
            $.get('/Home/GetTabCount', { userViewID: id }, function (n) { $('#count' + id).text(n); });
        },
        reload: function () { pts.home.loadTab($('#homepageTabs li.active a')); },
        init: function () {
            $('#homepageTabs a').on('shown.bs.tab', function () { pts.home.loadTab(this); });
            pts.home.reload();
            $(document).on('click', '[data-prescription]', function () {
                $('#detailsContent').load('/Home/Details', { id: $(this).data('prescription') }, function () { $('#details').modal('show'); });
            });
            var hub = $.connection && $.connection.homepageHub;
            if (!hub) return;
            var say = function (r) {
                $('#hubStatus').text((r.ResponseText || '') + (r.Prescription ? ' (' + r.Prescription.PrescriptionId + ')' : ''));
                pts.home.reload();
            };
            hub.client.eventRecorded = say;
            hub.client.statusChanged = say;
            hub.client.messageStatusChanged = say;
            hub.client.responsiblePharmacistChanged = say;
            hub.client.bulkUpdateStarted = function (r) { $('#hubStatus').text('Bulk update started'); };
            hub.client.bulkUpdateCompleted = say;
            $.connection.hub.start().done(function () { $('#hubStatus').text('Connected'); });
        }
    }
};
$(pts.actionsMenu);
