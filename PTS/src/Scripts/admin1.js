// Page script of the administration pages for activities, job roles, notes, prescription types,
// regimens, cost centres, CD reasons and drugs: the search box, the edit panel and the list editors.
// Elements with data-url send their data-params, the inputs inside data-inputs (names listed in
// data-csv are joined with commas) and the page's anti-forgery token; an HTML reply replaces
// data-target (the edit panel by default), a JSON or empty reply is shown as a message.
var admin1 = {
    message: function (text, ok) {
        $('#admin1Message').attr('class', ok ? 'text-success' : 'text-danger').text(text);
    },
    search: function () {
        var page = $('#admin1'), q = $('#admin1Search').val();
        if (!q) { $('#admin1Results').empty(); return; }
        $.get(page.data('search'), $.param({ q: q }) + '&' + $('#admin1SearchOptions :input').serialize(), function (items) {
            $('#admin1Results').html($.map(items || [], function (i) {
                return $('<a href="#" class="list-group-item">').attr('data-url', page.data('edit') + '?id=' + encodeURIComponent(i.Key)).attr('data-method', 'GET').text(i.Value);
            }));
        });
    },
    data: function (el) {
        var data = $.extend({}, el.data('params')), csv = (el.data('csv') || '').split(',');
        var src = el.is('form') ? el : $(el.data('inputs') || []);
        $.each(src.find(':input').addBack(':input').serializeArray(), function (n, f) {
            if (data[f.name] === undefined) data[f.name] = f.value;
            else if (csv.indexOf(f.name) >= 0) data[f.name] += ',' + f.value;
            else data[f.name] = [].concat(data[f.name], f.value);
        });
        if (!data.__RequestVerificationToken) data.__RequestVerificationToken = $('input[name=__RequestVerificationToken]').first().val();
        return data;
    },
    send: function (el, method, url, data) {
        if (el.data('confirm') && !confirm(el.data('confirm'))) return;
        if (method.toUpperCase() === 'GET') delete data.__RequestVerificationToken;
        $.ajax({ type: method, url: url, data: data, traditional: true }).done(function (r) {
            if (typeof r === 'string' && r !== '') {
                var t = $(el.data('target') || '#admin1Panel').html(r);
                // A list whose data-check answers {canAdd} shows or hides its data-shows controls.
                if (t.data('check')) $.get(t.data('check'), function (c) { $(t.data('shows')).toggle(c.canAdd); });
                return;
            }
            if (r && r.success === false) { admin1.message(r.error || 'Not saved', false); return; }
            admin1.message('Done', true);
            if (el.data('clear')) $('#admin1Panel').empty();
            if (el.data('then')) $(el.data('target') || '#admin1Panel').load(el.data('then'));
            admin1.search();
        }).fail(function (x) { admin1.message(x.status + ' ' + x.statusText, false); });
    }
};
$(function () {
    $('#admin1Search').on('input', admin1.search);
    $('#admin1SearchOptions').on('change', admin1.search);
    $(document).on('click', '#admin1 [data-url]', function (e) {
        e.preventDefault();
        var el = $(this);
        admin1.send(el, el.data('method') || 'POST', el.data('url'), admin1.data(el));
    });
    $(document).on('submit', '#admin1 form', function (e) {
        e.preventDefault();
        var form = $(this);
        admin1.send(form, form.attr('method') || 'POST', form.attr('action'), admin1.data(form));
    });
    // The job role of an AD group mapping decides whether its wards or its dispensaries are listed.
    $(document).on('change', '#admin1 select[data-wardlist]', function () {
        var lists = $($(this).data('wardlist'));
        $.get('/JobRoles/GetWardOrDispensaryListFromJobRole', { jobRoleId: $(this).val() }, function (items) {
            lists.html($.map(items, function (i) { return $('<option>').val(i.id).text(i.description); }));
        });
    });
    // Icon picker and note builder: a choice is copied into the note's form field.
    $(document).on('change', '#admin1 [data-set]', function () {
        $($(this).data('set')).val($(this).val());
        $('#noteIconPreview').attr('class', 'fa fa-2x ' + $('#Icon').val()).css('color', '#' + $('#IconColour').val());
    });
    $(document).on('click', '#admin1 [data-insert]', function () {
        var box = $('#noteBuilderText');
        box.val(box.val() + $(this).attr('data-insert'));
    });
    $(document).on('click', '#admin1 [data-copy]', function () {
        $($(this).data('into')).val($($(this).data('copy')).val());
    });
});
