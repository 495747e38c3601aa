// Report centre page (SearchAndReports/Index): lists, searches and opens the reports of the chosen type
// (SearchAndReports, ActivityReports or CDReports) for the user's report view, and saves them as a homepage tab.
var reports = {
    c: function () { return '/' + $('#reportType').val() + '/'; },
    view: function () { return $('#userView').val(); },
    picked: function () { return $('.report-pick:checked').map(function () { return this.value; }).get().join(','); },
    list: function () { $('#reportsList').load(reports.c() + 'LoadReportList', { q: $('#reportSearch').val() }); },
    modal: function (url, data) { $('#reportModalContent').load(url, data, function () { $('#reportModal').modal('show'); }); }
};
$(function () {
    $('#reportType').on('change', function () {
        $('#report').attr('src', 'about:blank');
        $('#viewer').empty();
        $('#openViewer').toggle($(this).val() != 'SearchAndReports');
        reports.list();
    }).trigger('change');
    $('#reportSearch').on('input', function () {
        reports.list();
        if (this.value) $.get(reports.c() + 'ReportSearch', { q: this.value }, function (r) {
            $('#reportNames').html($.map(r || [], function (p) { return $('<option>').val(p.Value)[0]; }));
        });
    });
    $(document).on('click', '.report-open', function (e) {
        e.preventDefault();
        var name = $(this).data('report');
        $.get(reports.c() + 'GetReportSrc', { userViewId: reports.view() }, function (src) {
            $('#report').attr('src', src.replace('{REPORT}', encodeURIComponent(name)));
        });
    });
    $('#openViewer').on('click', function () {
        $('#viewer').load(reports.c() + 'ReportViewer', { userViewId: reports.view(), reportList: reports.picked() });
    });
    $('#editFilters').on('click', function () {
        reports.modal('/Users/ShowHomepageTabEditor', { userId: $('#reportCentre').data('user'), tabId: $('#userView option:selected').data('tab'),
            showModal: true, isSearchAndReports: true, reportType: $('#reportType option:selected').data('type') });
    });
    $('#saveAsTab').on('click', function () { reports.modal(reports.c() + 'GetSaveAsTabChooser'); });
    $(document).on('submit', '#saveAsTabForm', function (e) {
        e.preventDefault();
        $.post(reports.c() + 'SaveAsTab', $(this).serialize() + '&ReportList=' + encodeURIComponent(reports.picked()), function (id) {
            if (id > 0) {
                $('#reportModal').modal('hide');
                $('#saveAsTabSaved').html('Saved as a homepage tab. <a href="/">Home</a>');
            } else $('#saveAsTabResult').text('The tab could not be saved.');
        });
    });
});
