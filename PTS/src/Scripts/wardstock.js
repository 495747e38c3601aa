// Page script of the CD register (WardStock): the stock list page, its dialogs and their look-ups.
var wardStock = {
    root: '/WardStock/',
    dialog: function (url) {
        $('#wsDialogContent').load(url, function (r, status, xhr) {
            if (status === 'error') $('#wsDialogContent').html('<div class="modal-body text-danger">' + (xhr.status === 400 ? 'The CD register is not licensed.' : 'Not available (' + xhr.status + ').') + '</div>');
            $('#wsDialog').modal('show');
        });
    },
    claim: function (form) {
        return 'CD' + String(form.find('[name=TransactionType]').val()).toUpperCase().replace('TTOSTOCK', 'PATIENTSTOCK');
    },
    say: function (form, text) { form.find('.ws-message').text(text || ''); },
    search: function (input) {
        var q = input.val(), target = $(input.data('ws-target')), form = input.closest('form');
        if (q.length < 2) return;
        var data = { q: q };
        if (input.data('ws-values')) data.permissionValues = input.data('ws-values').split(',');
        if (input.data('ws-values') && input.data('ws-search').indexOf('permission=') < 0) data.permission = wardStock.claim(form);
        if (input.data('ws-place')) data[input.data('ws-place')] = $('#wsPlace').val();
        $.ajax({ url: input.data('ws-search'), data: data, traditional: true }).done(function (list) {
            var blank = target.find('option[value=""]').length > 0;
            target.empty();
            if (blank) target.append('<option value=""></option>');
            $.each(list || [], function (i, r) {
                var key = r.Key === undefined ? r : r.Key, text = r.Value === undefined ? r : r.Value;
                target.append($('<option>').val(String(key).split('<br/>')[0]).text(String(text).split('|')[0].split('<br/>').join(', ')));
            });
            target.val(target.find('option[value!=""]').first().val()).trigger('change');
        });
    },
    submitted: function (form) {
        var modal = form.closest('.modal');
        form.find('[data-ws-from]').each(function () { $(this).val($($(this).data('ws-from')).val()); });
        $.post(form.attr('action'), form.serialize()).done(function (r) {
            if (form.data('ws-replace') && typeof r === 'string') return $('#wsDialogContent').html(r);
            if (typeof r === 'object' && !r.success) return wardStock.say(form, r.message);
            modal.modal('hide');
            if (r && r.message) alert(r.message);
            location.reload();
        }).fail(function (xhr) {
            wardStock.say(form, { 400: 'Refused: the CD register is not licensed, or the request is incomplete.', 401: 'You may not change the stock list.', 403: 'Refused: the drug is already on the list, or the item has transactions.' }[xhr.status] || xhr.statusText);
        });
    },
    init: function () {
        var page = $('#wardStock');
        $(document).on('click', '[data-ws-dialog]', function () { wardStock.dialog($(this).data('ws-dialog')); });
        $(document).on('click', '#wsDialogContent .pagination a[href]', function (e) { e.preventDefault(); wardStock.dialog($(this).attr('href')); });
        $(document).on('input', '[data-ws-search]', function () {
            var input = $(this);
            clearTimeout(input.data('ws-timer'));
            input.data('ws-timer', setTimeout(function () { wardStock.search(input); }, 300));
        });
        $(document).on('change', 'select[data-ws-name]', function () {
            $(this).closest('form').find('input[name="' + $(this).data('ws-name') + '"]').val($(this).val() ? $(this).find('option:selected').text().replace(/ \([^)]*\)$/, '') : '');
        });
        $(document).on('change', 'select[data-ws-copy]', function () {
            $(this).closest('form').find('input[name="' + $(this).data('ws-copy') + '"]').val($(this).val());
        });
        $(document).on('change', '#wsInstigator', function () {
            var form = $(this).closest('form');
            $.get(wardStock.root + 'CanSelfWitness', { userId: $(this).val(), transactionType: form.find('[name=TransactionType]').val() }, function (ok) {
                form.find('.ws-self').text(ok ? 'May witness their own entries: the witness can be left empty.' : '');
            });
        });
        $(document).on('click', '.ws-check', function () {
            var form = $(this).closest('form');
            $.post(wardStock.root + 'checkUserAndWitness', {
                DrugId: form.data('ws-drug'), Permission: wardStock.claim(form),
                userId: form.find('[name=InstigatorID]').val(), userPassword: form.find('[name=userPassword]').val(),
                witnessId: form.find('[name=WitnessID]').val(), witnessPassword: form.find('[name=witnessPassword]').val()
            }, function (r) { wardStock.say(form, r.message); });
        });
        $(document).on('submit', 'form.ws-form', function (e) { e.preventDefault(); wardStock.submitted($(this)); });
        page.on('change', '[data-ws-orderable]', function () {
            var box = $(this);
            $.post(wardStock.root + 'SetCanBeOrdered', { WardStockItemId: box.data('ws-orderable'), CanBeOrdered: box.prop('checked') })
                .fail(function () { box.prop('checked', !box.prop('checked')); alert('Not changed: the CD register is not licensed, or you may not change the stock list.'); });
        });
        page.on('click', '[data-ws-delete]', function () {
            if (!confirm('Remove this drug from the stock list?')) return;
            $.post(wardStock.root + 'Delete', { WardStockItemId: $(this).data('ws-delete') }).done(function () { location.reload(); })
                .fail(function (xhr) { alert(xhr.status === 403 ? 'A drug with transactions cannot be removed.' : 'Not removed (' + xhr.status + ').'); });
        });
        page.on('input', '#wsFind', function () {
            var q = $(this).val(), rows = page.find('tr[data-drug]');
            if (q.length < 2) return rows.show();
            $.ajax({ url: wardStock.root + 'DrugsSearch', data: { q: q, wardIDs: [page.data('place')], isDispensary: page.data('dispensary') }, traditional: true }).done(function (list) {
                var ids = $.map(list || [], function (r) { return r.Key; });
                rows.each(function () { $(this).toggle(ids.indexOf(String($(this).data('drug'))) >= 0); });
            });
        });
        $('#wsLastHandover').each(function () { $(this).load($(this).data('url')); });
    }
};
$(wardStock.init);
