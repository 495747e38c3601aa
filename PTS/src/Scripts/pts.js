// Page script of the PTS site: the actions menu on every page (its homepage actions are in home.js).
var pts = {
    actionsMenu: function () {
        var menu = $('#actionsMenu');
        if (menu.length) menu.load('/Home/loadActionsMenu', { Controller: menu.data('controller') });
        menu.on('click', '[data-action=about]', function () {
            if (!$('#aboutModal').length) $('body').append('<div id="aboutModal" class="modal fade" tabindex="-1"><div class="modal-dialog"><div class="modal-content"></div></div></div>');
            $('#aboutModal .modal-content').load('/Home/About', function () { $('#aboutModal').modal('show'); });
            return false;
        });
        menu.on('click', '[data-action=defaultDispensary]', function () {
            $.post('/Home/ChangeUsersDefaultDispensary', { userId: $(this).closest('[data-user]').data('user'), dispensaryId: $(this).data('id') }, function (r) {
                alert(r.success ? r.message : r.error);
                if (r.success) location.reload();
            });
            return false;
        });
    }
};
$(pts.actionsMenu);
