// Page script of the barcode sheet and printer pages. Elements say what they do with data attributes:
//   #labelsSearch data-url data-edit  lists the search action's results; a result opens its Edit in #labelsPanel
//   data-get="url" [data-target]      loads the url into the target (default: #labelsPanel)
//   data-post="url" [data-args='{}']  posts the page's anti-forgery token, the arguments (its own and its parents') and the named inputs of the enclosing .labels-pick:
//                                     ticked checkboxes of one name as a CSV (data-split="name" sends it as an
//                                     array), their data-label as a CSV named by data-label-for. An HTML answer replaces
//                                     data-target; a JSON answer reports its error or opens data-then (+ its id;
//                                     "" closes the panel; default: the panel's page again)
//   data-confirm="text"               asks first
// Forms of class labels-form post their fields and show the answer the same way. An answer put in the panel
// that holds data-self="url" is reopened from that url.
var labels = {
    last: null,
    open: function (url) {
        labels.last = url;
        $('#labelsPanel').load(url, function (r, status, xhr) { if (status === 'error') alert(xhr.status + ' ' + xhr.statusText); });
    },
    done: function (el, r) {
        if (typeof r !== 'object' || r === null) {
            $(el.data('target') || '#labelsPanel').html(r);
            labels.last = $('#labelsPanel [data-self]').data('self') || labels.last;
            return;
        }
        if (r.success === false) { alert(r.error || 'Not done'); return; }
        var then = el.data('then');
        if (then === '') { labels.last = null; $('#labelsPanel').empty(); labels.search(); }
        else if (then) labels.open(then + (r.id !== undefined ? r.id : ''));
        else if (labels.last) labels.open(labels.last);
    },
    args: function (el) {
        var a = { __RequestVerificationToken: $('input[name=__RequestVerificationToken]').first().val() };
        $(el.parents('[data-args]').get().reverse()).each(function () { $.extend(a, $(this).data('args')); });
        $.extend(a, el.data('args'));
        el.closest('.labels-pick').find(':input[name]').each(function () {
            var n = this.name, t = $(this);
            if (this.type === 'checkbox') {
                if (a[n] === undefined) a[n] = '';
                if (!this.checked) return;
                a[n] += (a[n] ? ',' : '') + this.value;
                if (t.data('label-for')) { var l = t.data('label-for'); a[l] = (a[l] ? a[l] + ',' : '') + t.data('label'); }
            } else if (this.type !== 'radio' || this.checked) a[n] = t.val();
        });
        if (el.data('split')) a[el.data('split')] = a[el.data('split')] ? a[el.data('split')].split(',') : [];
        return a;
    },
    search: function () {
        var box = $('#labelsSearch'), q = box.val();
        if (!box.length || q === '') { $('#labelsResults').empty(); return; }
        $.get(box.data('url'), { q: q }, function (list) {
            var ul = $('#labelsResults').empty();
            $.each(list || [], function (i, kv) {
                $('<a href="#" class="list-group-item"></a>').text(kv.Value).attr('data-get', box.data('edit') + encodeURIComponent(kv.Key)).appendTo(ul);
            });
        });
    }
};
$(function () {
    $('#labelsSearch').on('input', labels.search);
    $(document).on('click', '[data-get]', function (e) {
        e.preventDefault();
        var el = $(this);
        if (el.data('target')) $(el.data('target')).load(el.data('get'));
        else labels.open(el.data('get'));
    });
    $(document).on('click', '[data-post]', function (e) {
        e.preventDefault();
        var el = $(this);
        if (el.data('confirm') && !confirm(el.data('confirm'))) return;
        $.ajax({ url: el.data('post'), type: 'POST', data: labels.args(el), traditional: true })
            .done(function (r) { labels.done(el, r); })
            .fail(function (xhr) { alert(xhr.status + ' ' + xhr.statusText); });
    });
    $(document).on('submit', 'form.labels-form', function (e) {
        e.preventDefault();
        var f = $(this);
        $.post(f.attr('action'), f.serialize())
            .done(function (r) { labels.done(f, r); labels.search(); })
            .fail(function (xhr) { alert(xhr.status + ' ' + xhr.statusText); });
    });
});
