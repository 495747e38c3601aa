// Page script of the homepage: its tabs, a prescription's details and actions, the widgets, the
// search, the actions on ticked prescriptions and the live hub (HomepageHub).
pts.home = {
    // The answers of the Home actions: true or an error text, or {success, error(s), message}.
    answer: function (r) {
        var ok = r === true || (r && r.success === true);
        return { ok: ok, text: ok ? (r && r.message) || 'Done' : (typeof r === 'string' ? r : (r && (r.error || r.errors)) || 'Not done') };
    },
    say: function (where, r) {
        var a = pts.home.answer(r);
        $(where).html($('<div class="alert">').addClass(a.ok ? 'alert-success' : 'alert-danger').text(a.text));
        return a.ok;
    },
    post: function (url, data, done, where) {
        $.ajax({ url: url, type: 'POST', data: data, traditional: true }).done(function (r) {
            if (pts.home.say(where || '#homeMessage', r) && done) done(r);
        }).fail(function (x) { pts.home.say(where || '#homeMessage', 'Failed (' + x.status + ')'); });
    },
    now: function () {
        var d = new Date(), p = function (n) { return (n < 10 ? '0' : '') + n; };
        return d.getFullYear() + '-' + p(d.getMonth() + 1) + '-' + p(d.getDate()) + ' ' + p(d.getHours()) + ':' + p(d.getMinutes()) + ':' + p(d.getSeconds());
    },
    user: function () { return $('#homePage').data('user'); },
    // Shows the prompts an action needs (note fields) in the area, then calls go with their fields.
    prompt: function (where, html, label, go) {
        if (!$.trim(html)) return go([]);
        var area = $(where).html(html);
        if (!area.find('[data-action]').length) area.append($('<button class="btn btn-primary btn-sm">').text(label));
        area.find('button').last().on('click', function () { go(area.find(':input').serializeArray()); area.empty(); return false; });
    },
    // Status changes send the notes of their trigger: started, completed, collected, delivered.
    trigger: { 1: 1, 3: 2, 5: 3, 7: 4 },

    loadTab: function (link, page) {
        var id = $(link).data('userview'), kind = $(link).data('kind'), body = $('#body' + id);
        $('#header' + id).load('/Home/LoadHeader?userViewID=' + id);
        var url = { events: '/Home/LoadEvents', reports: '/Home/LoadReports', transactions: '/WardStock/LoadTransactions' }[kind] || '/Home/LoadPrescriptions';
        body.load(url + '?' + $.param({ userViewID: id, page: page || 1 }), function (response, status) {
            if (status === 'error') body.html('<p class="text-muted">No prescriptions to show.</p>');
        });
        $.get('/Home/GetTabCount', { userViewID: id }, function (n) { $('#count' + id).text(n); });
    },
    activeTab: function () { return $('#homepageTabs li.active a'); },
    reload: function () { pts.home.loadTab(pts.home.activeTab()); },

    // A prescription's details, in the modal.
    open: function (id, answer) {
        $('#detailsContent').load('/Home/Details?id=' + id, function (response, status) {
            if (status === 'error') $('#detailsContent').html('<div class="modal-body">This prescription could not be loaded.</div>');
            if (answer) pts.home.say('#detailsMessage', answer);
            $('#details').modal('show');
        });
    },
    refresh: function (r) { pts.home.open($('#prescriptionDetails').data('id'), r); pts.home.reload(); },
    details: function (action, el) {
        var box = $('#prescriptionDetails'), id = box.data('id'), msg = '#detailsMessage', done = pts.home.refresh;
        switch (action) {
            case 'save':
                box.find('.drugs').each(function () {
                    var prefix = $(this).data('prefix');
                    $(this).find('.drug').each(function (i) {
                        $(this).find(':input').each(function () { this.name = this.name.replace(/Drugs\[\d+\]/, 'Drugs[' + i + ']'); });
                    });
                });
                return pts.home.post('/Home/Details', $('#detailsForm').serialize(), done, msg);
            case 'addDrug':
                var drugs = $(el).closest('fieldset').find('.drugs'), code = $(el).closest('.input-group').find('.new-drug').val();
                return $.get('/Home/AddDrug', { drugid: code, patientid: drugs.data('patient'), containerPrefix: drugs.data('prefix') + '[' + drugs.find('.drug').length + ']' }, function (html) {
                    if ($.trim(html)) drugs.append(html); else pts.home.say(msg, 'Unknown drug');
                });
            case 'removeDrug': return $(el).closest('.drug').remove();
            case 'recordEvent': return pts.home.post('/Home/RecordEvent', { PrescriptionId: id, ActivityId: $('#activityId').val() }, done, msg);
            case 'note':
                var noteId = $('#noteId').val(), text = $('#noteId option:selected').text();
                if (!noteId) return;
                return $.get('/Home/GetNoteHTML', { NoteId: noteId, PrescriptionID: id }, function (html) {
                    pts.home.prompt('#detailsPrompt', html, 'Record note', function (f) {
                        var data = { PrescriptionId: id, NoteId: noteId, NoteText: text };
                        $.each(f, function (i, x) { data[{ Text: 'NoteText', signatureText: 'Signature', noteDate: 'NoteDate' }[x.name] || x.name] = x.value; });
                        data.NoteId = noteId; data.PrescriptionId = id;
                        pts.home.post('/Home/RecordNote', data, done, msg);
                    });
                });
            case 'status':
                var status = $('#newStatus').val(), change = function (f) {
                    pts.home.post('/Home/ChangePrescriptionStatus', $.param({ prescriptionId: id, status: status, statusDate: pts.home.now(), userId: box.data('user') }) + (f.length ? '&' + $.param(f) : ''), done, msg);
                };
                if (pts.home.trigger[status] === undefined) return change([]);
                return $.get('/Home/GetStatusNotes', { prescriptionId: id, sendTrigger: pts.home.trigger[status] }, function (html) { pts.home.prompt('#detailsPrompt', html, 'Change status', change); });
            case 'repeatStatus': return pts.home.post('/Home/repeatPrescriptionStatus', { id: id }, null, msg);
            case 'ward': return pts.home.post('/Home/ChangeWard', { prescriptionId: id, wardId: $(el).data('ward') || $('#wardId').val() }, done, msg);
            case 'bag': return pts.home.post('/Home/AddToBag', { bagId: $('#bagId').val(), prescriptionId: id }, done, msg);
            case 'unbag': return pts.home.post('/Home/RemoveFromBag', { prescriptionId: id }, done, msg);
            case 'deleteNote': return pts.home.post('/Home/DeleteNote', { PrescriptionID: id, PrescriptionNoteID: $(el).data('note') }, done, msg);
            case 'upload':
                return $.ajax({ url: '/Home/UploadFileToPrescription', type: 'POST', data: new FormData($('#uploadForm')[0]), processData: false, contentType: false })
                    .done(function (html) { $('#attachments').html(html); }).fail(function (x) { pts.home.say(msg, 'Not uploaded (' + x.status + ')'); });
            case 'deleteFile':
                return $.post('/Home/DeleteFile', { PrescriptionAttachmentID: $(el).data('file') }, function (html) { $('#attachments').html(html); });
            case 'toFollow': return $('#detailsPrompt').load('/Home/GetMultiToFollowChooser?' + $.param({ userId: box.data('user'), prescriptionId: id }));
            case 'toFollowSave':
                // a count for each patient, in the prescription's order (0 for one who stays), or the dispensed doses of each chosen drug
                var drugIds = $('#toFollowForm [name=drugIds]:checked'), counted = drugIds.length ? drugIds : $('#toFollowForm [name=patientOrDrugIds]'), picked = counted.filter(':checked');
                return $.ajax({
                    url: '/api/events/CreateToFollow', type: 'POST', contentType: 'application/json', data: JSON.stringify({
                        PrescriptionId: id, UserBarcode: box.data('barcode'), PrescriptionTypeId: $('#toFollowTypeId').val(), usingDrugIds: drugIds.length > 0,
                        patientOrDrugIds: picked.map(function () { return +this.value; }).get(), NoOfItems: counted.map(function () { return this.checked ? +$(this).data('items') : 0; }).get()
                    })
                }).done(function (r) { pts.home.say(msg, r.WasError ? r.ResponseText : { success: true, message: r.ResponseText }); if (!r.WasError) done(); });
            case 'regimenItem': return $('#detailsPrompt').load('/Home/AddRegimenItemChooser?PrescriptionId=' + id);
            case 'regimenItemSave':
                return $.post('/Home/AddRegimenItemToPrescription?ParentPrescriptionId=' + id, $('#regimenItemForm').serialize())
                    .done(function () { pts.home.say(msg, true); done(); }).fail(function (x) { pts.home.say(msg, 'Not added (' + x.status + ')'); });
        }
    },

    // The actions on the prescriptions ticked on a tab (actions menu).
    ticked: function () { return $('.select-prescription:checked').map(function () { return this.value; }).get(); },
    multi: function (what, value, text) {
        var ids = pts.home.ticked(), done = pts.home.reload;
        if (!ids.length) return pts.home.say('#homeMessage', 'Tick one or more prescriptions first');
        if (what === 'note') return $.get('/Home/GetNoteHTML', { NoteId: value }, function (html) {
            pts.home.prompt('#homeMessage', html, 'Record note', function (f) {
                var data = { PrescriptionIds: ids, NoteId: value, NoteText: text };
                $.each(f, function (i, x) { if (x.name !== 'NoteId') data[{ Text: 'NoteText', signatureText: 'Signature' }[x.name] || x.name] = x.value; });
                pts.home.post('/Home/RecordNoteForMultiplePrescriptions', data, done);
            });
        });
        if (what === 'status') {
            var change = function (f) {
                pts.home.post('/Home/ChangePrescriptionStatusForMultiplePrescriptions', $.param({ prescriptionIds: ids, status: value, statusDate: pts.home.now(), userId: pts.home.user() }, true) + (f.length ? '&' + $.param(f) : ''), done);
            };
            if (pts.home.trigger[value] === undefined) return change([]);
            return $.ajax({ url: '/Home/GetStatusNotesForMultiplePrescriptions', data: { prescriptionIds: ids, sendTrigger: pts.home.trigger[value] }, traditional: true })
                .done(function (html) { pts.home.prompt('#homeMessage', html, 'Change status', change); });
        }
        if (what === 'ward') return pts.home.post('/Home/ChangeWardForMultiplePrescriptions', { prescriptionIds: ids, wardId: value }, done);
        if (what === 'unbag') return pts.home.post('/Home/RemoveFromBagForMultiplePrescriptions', { prescriptionIds: ids }, done);
    },

    // Widgets the user's claims show (completed today, average waits, activities, pharmacists).
    widgets: function () {
        $('[data-widget]').each(function () {
            var box = $(this);
            box.load(box.data('widget') + '?userId=' + encodeURIComponent(pts.home.user()), function () {
                box.find('canvas.pts-chart').each(function () {
                    new Chart(this.getContext('2d'), { type: $(this).data('type'), data: { labels: $(this).data('labels'), datasets: new Function('return ' + $(this).attr('data-datasets'))() } });
                });
            });
        });
        $.post('/Home/LoadResponsiblePharmacistForStatusScreen', { userId: pts.home.user() }, function (s) { $('#responsibleNow').text(s); });
    },
    pharmacist: function (action, el) {
        var d = $(el).data('dispensary') || $('#rpChooser').data('dispensary'), me = $('#homePage').data('barcode');
        if (action === 'chooseRP') return $('#rpChooser').data('dispensary', d).load('/Home/GetResponsiblePharmacistChooser?' + $.param({ userId: pts.home.user(), dispensaryId: d }));
        $.ajax({
            url: '/api/events/' + (action === 'setRP' ? 'RecordResponsiblePharmacist' : 'EndResponsiblePharmacist'), type: 'POST', contentType: 'application/json',
            data: JSON.stringify({ responsiblePharmacistBarcode: $(el).data('barcode'), recordedByBarcode: me, dispensaryId: d })
        }).done(function (r) { pts.home.say('#homeMessage', r.WasError ? r.ResponseText : { success: true, message: r.ResponseText }); pts.home.widgets(); });
    },
    // The status-screen message of the user's tab, in turn, each for its own time.
    message: function (index) {
        $.post('/Home/GetMessage', { userId: pts.home.user(), messageType: 0, messageIndex: index || 1, tabStyle: 0 }, function (m) {
            $('#statusMessage').html(m.messagetext);
            if (m.secondsduration > 0) setTimeout(function () { pts.home.message(m.messageindex); }, m.secondsduration * 1000);
        });
    },

    // The live hub: handle(name, response) gets each message sent to the user's dispensaries.
    hub: function (handle) {
        var hub = $.connection && $.connection.homepageHub;
        if (!hub) return;
        $.each(['eventRecorded', 'statusChanged', 'messageStatusChanged', 'responsiblePharmacistChanged', 'bulkUpdateStarted', 'bulkUpdateCompleted'], function (i, name) {
            hub.client[name] = function (r) { handle(name, r || {}); };
        });
        $.connection.hub.start().done(function () { $('#hubStatus').text('Connected to live updates'); });
    },
    live: function (name, r) {
        var p = r.Prescription, tab = pts.home.activeTab();
        $('#hubStatus').text(new Date().toLocaleTimeString() + ' ' + (r.ResponseText || name) + (p ? ' (' + (p.TicketNumber || p.PrescriptionId) + ')' : ''));
        if (name === 'responsiblePharmacistChanged') return pts.home.widgets();
        if (name === 'bulkUpdateStarted') return;
        if (p && name !== 'bulkUpdateCompleted' && $('#prescription' + p.PrescriptionId).length) {
            return $.get('/Home/LoadPrescription', { PrescriptionId: p.PrescriptionId, TabStyle: 0, ShowProgressBar: true }, function (html) { $('#prescription' + p.PrescriptionId).replaceWith(html); });
        }
        if (p && name !== 'bulkUpdateCompleted') {
            return $.get('/Home/IsPrescriptionOnHomepageTab', { UserViewId: tab.data('userview'), PrescriptionId: p.PrescriptionId }, function (r2) { if (r2.isonhomepagetab) pts.home.reload(); });
        }
        pts.home.reload();
    },

    init: function () {
        $('#homepageTabs a').on('shown.bs.tab', function () { pts.home.loadTab(this); });
        pts.home.reload();
        $(document).on('click', '[data-prescription]', function () { pts.home.open($(this).data('prescription')); return false; });
        $(document).on('click', '#prescriptionDetails [data-action], #detailsPrompt [data-action]', function () { pts.home.details($(this).data('action'), this); return false; });
        $(document).on('click', '.tab-body [data-page]', function () { pts.home.loadTab(pts.home.activeTab(), $(this).data('page')); return false; });
        $(document).on('change', '#actionsMenu .multi-note', function () { if (this.value) pts.home.multi('note', this.value, $(this).find('option:selected').text()); this.value = ''; });
        $(document).on('change', '#multiStatus', function () { if (this.value) pts.home.multi('status', this.value); this.value = ''; });
        $(document).on('change', '#multiWard', function () { if (this.value) pts.home.multi('ward', this.value); this.value = ''; });
        $(document).on('click', '[data-action=multiUnbag]', function () { pts.home.multi('unbag'); return false; });
        $(document).on('click', '[data-action=chooseRP], [data-action=setRP], [data-action=endRP]', function () { pts.home.pharmacist($(this).data('action'), this); return false; });
        $('#searchForm').on('submit', function () { $('#searchResults').load('/Home/PrescriptionSearch?' + $(this).serialize(), function (r, s) { if (s === 'error') $('#searchResults').text('Nothing found.'); }); return false; });
        pts.home.widgets();
        pts.home.message();
        pts.home.hub(pts.home.live);
        window.showPrescriptionDetails = pts.home.open; // named in the links of system notes and booking-in messages
    },

    // The test scanner page: records what a scanner would send to api/events.
    scanner: function () {
        $('[data-action=scan]').on('click', function () {
            var f = $('#scannerForm'), user = f.find('[name=userBarcode]').val(), activity = f.find('[name=activityId]').val(), target = +f.find('[name=targetId]').val();
            var call = { CAN: ['RecordCancellation', { userBarcode: user, targetId: target, targetType: 1, activityId: 0 }], RES: ['RecordResponsiblePharmacist', { responsiblePharmacistBarcode: user, recordedByBarcode: user, dispensaryId: target }] }[activity]
                || ['RecordEvent', { userBarcode: user, targetId: target, targetType: 1, activityId: +activity }];
            $.ajax({ url: '/api/events/' + call[0], type: 'POST', contentType: 'application/json', data: JSON.stringify(call[1]) })
                .always(function (r) { $('#scannerResult').text(JSON.stringify(r.responseJSON || r, null, 2)); });
        });
    }
};
