// Page script of the administration pages for dispensaries, wards, ward groups, bags, homepage tabs
// and users. Elements say what they do with data attributes:
//   data-get="url"                  loads the url into data-target (default: the edit panel)
//   data-post="url" data-args='{}'  posts the arguments; an HTML answer replaces data-target, a JSON
//                                   answer reports its error or reopens data-then (default: the panel's page)
//   data-pick="name"                inside .admin-pick: adds the checked .pick values as a CSV argument,
//                                   and every named input of the .admin-pick as an argument
//   data-array="name:selector"      adds the checked .pick values under selector as an array argument
// The data-args of enclosing elements are sent too (e.g. the id of the ward being edited).
// With data-bulk on the search box, each result can be ticked for the bulk actions.
//   data-append="selector"          appends an HTML answer to selector instead
//   data-confirm="text"             asks first
// Forms of class admin-form post their fields the same way.
var admin2 = {
    last: null,
    open: function (url) {
        admin2.last = url;
        $('#adminMessage').text('');
        $('#adminPanel').load(url, function (r, status, xhr) { if (status === 'error') admin2.fail(xhr); });
    },
    fail: function (xhr) { alert(xhr.status + ' ' + xhr.statusText); },
    done: function (el, r) {
        if (typeof r === 'object' && r !== null && !$.isArray(r)) {
            if (r.success === false) alert(r.error || 'Not done');
            else if (r.sid) $.post(el.data('next'), $.extend(admin2.args(el), { sid: r.sid })).done(function (h) { $(el.data('target')).html(h); }).fail(admin2.fail);
            else if (r.homepageTabId) admin2.open($('#adminSearch').data('edit') + r.homepageTabId);
            else if (el.data('then') === 'none') $('#adminMessage').text('Done');
            else if (el.data('then')) admin2.open(el.data('then'));
            else if (admin2.last) admin2.open(admin2.last);
            else $('#adminMessage').text('Done');
        } else if (el.data('append')) $(el.data('append')).append(r);
        else if (el.data('target')) { $(el.data('target')).html(r); el.closest('.admin-chooser').remove(); }
        else if (el.data('then') === 'none') $('#adminMessage').text('Done');
        else { admin2.last = null; $('#adminPanel').html(r); }
    },
    args: function (el) {
        var a = { __RequestVerificationToken: $('input[name=__RequestVerificationToken]').first().val() };
        $(el.parents('[data-args]').get().reverse()).each(function () { $.extend(a, $(this).data('args')); });
        $.extend(a, el.data('args'));
        var box = el.closest('.admin-pick');
        if (box.length) {
            box.find(':input[name]').each(function () {
                if (this.type === 'radio' && !this.checked) return;
                var v = $(this).val();
                if (this.type === 'checkbox') a[this.name] = this.checked; else a[this.name] = $.isArray(v) ? v.join(',') : v;
            });
            if (el.data('pick')) a[el.data('pick')] = box.find('.pick:checked').map(function () { return this.value; }).get().join(',');
        }
        if (el.data('array')) {
            var p = el.data('array').split(':');
            a[p[0]] = $(p[1]).find('.pick:checked').map(function () { return this.value; }).get();
        }
        return a;
    },
    search: function () {
        var box = $('#adminSearch'), q = box.val();
        if (q === '') { $('#adminResults').empty(); return; }
        $.ajax({ url: box.data('url'), type: box.data('method') || 'GET', data: { q: q }, traditional: true }).done(function (list) {
            var ul = $('#adminResults').empty();
            $.each(list || [], function (i, kv) {
                var a = $('<a href="#" class="list-group-item"></a>').text(kv.Value).attr('data-get', box.data('edit') + encodeURIComponent(kv.Key)).appendTo(ul);
                if (box.data('bulk')) $('<input type="checkbox" class="pick pull-right" />').val(kv.Key).prependTo(a).on('click', function (e) { e.stopPropagation(); });
            });
        });
    }
};
$(function () {
    $('#adminSearch').on('input', admin2.search);
    $(document).on('click', '[data-get]', function (e) {
        e.preventDefault();
        var el = $(this);
        if (el.data('target')) $(el.data('target')).load(el.data('get'), function (r, status, xhr) { if (status === 'error') admin2.fail(xhr); });
        else admin2.open(el.data('get'));
    });
    $(document).on('click', '[data-post]', function (e) {
        e.preventDefault();
        var el = $(this);
        if (el.data('confirm') && !confirm(el.data('confirm'))) return;
        $.ajax({ url: el.data('post'), type: 'POST', data: admin2.args(el), traditional: true })
            .done(function (r) { admin2.done(el, r); }).fail(admin2.fail);
    });
    // Homepage tab filters: a list of choices or the ticked bags fill the filter's comma-separated values.
    $(document).on('change', 'select.filter-values', function () { $(this).siblings('.filter-value').val(($(this).val() || []).join(',')); });
    $(document).on('change', '.bag-filter', function () {
        var u = $(this).data('unique');
        $('.filter-value[data-unique=' + u + ']').val($('.bag-filter[data-unique=' + u + ']:checked').map(function () { return this.value; }).get().join(','));
    });
    $(document).on('input', '.bag-search', function () {
        var u = $(this).data('unique');
        $.post('/Bags/BagSearch', { q: $(this).val() }, function (list) {
            $('#bags' + u + ' .bag-found').remove();
            $.each(list || [], function (i, kv) {
                $('<label class="checkbox-inline bag-found"><input type="checkbox" class="bag-filter" /> </label>').append(document.createTextNode(kv.Value))
                    .appendTo('#bags' + u).find('input').val(kv.Key).attr('data-unique', u);
            });
        });
    });
    $(document).on('submit', 'form.admin-form', function (e) {
        e.preventDefault();
        var form = $(this);
        $.post(form.attr('action'), form.serialize()).done(function (r) { admin2.done(form, r); }).fail(admin2.fail);
    });
});
