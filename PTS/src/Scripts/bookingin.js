// Page script of Booking in (Views/BookingIn/Index): rebuilds the form when the dispensary, type or
// regimen changes, and fetches its fragments (patients, drugs, notes, batches, patient look-up).
var bookingIn = {
    form: function () { return $('#bookingInForm'); },
    val: function (name) { return bookingIn.form().find('[name="' + name + '"]').val(); },
    rebuild: function (action) {
        $.post('/BookingIn/' + action, bookingIn.form().serialize(), function (html) { if (html) $('#bookingIn').replaceWith(html); });
    },
    jsonDate: function (v) {
        var m = /\/Date\((-?\d+)\)\//.exec(v || '');
        if (!m) return v;
        var d = new Date(+m[1]);
        return d.getFullYear() + '-' + ('0' + (d.getMonth() + 1)).slice(-2) + '-' + ('0' + d.getDate()).slice(-2);
    }
};
window.showPrescriptionDetails = function (id) { window.open('/Home/Details?id=' + id); };

$(document).on('change', '#bookingInForm [data-rebuild]', function () { bookingIn.rebuild($(this).data('rebuild')); });

$(document).on('change', '#StartType', function () {
    var type = bookingIn.val('PrescriptionTypeId'), trigger = $(this).val();
    $('#notes').load('/BookingIn/ReloadNotes', { sendTrigger: trigger, prescriptionId: bookingIn.val('BookingInViewModelID'), prescriptionTypeId: type });
    $.get('/BookingIn/ReloadPrintButton', { sendTrigger: trigger, prescriptionTypeId: type, dispensaryId: bookingIn.val('DispensaryId') }, function (b) { $('#DefaultBarcodeType').val(b); });
});

$(document).on('click', '#addPatient', function () {
    $.get('/BookingIn/AddPatient', { prescriptionTypeId: bookingIn.val('PrescriptionTypeId'), Index: $('#patients .patient').length, BookingInViewModelID: bookingIn.val('BookingInViewModelID') }, function (html) { $('#patients').append(html); });
});

$(document).on('click', '.patient-lookup', function () {
    var panel = $(this).closest('.patient'), type = $(this).data('idtype');
    var id = panel.find('[data-field="' + (type == 1 ? 'NationalID' : 'LocalID') + '"]').val();
    $.get('/BookingIn/patientIdLookup', { patientId: id, patientIdType: type, dispensaryId: bookingIn.val('DispensaryId'), prescriptionTypeId: bookingIn.val('PrescriptionTypeId') }, function (r) {
        if (!r || !r.Patients || !r.Patients.length) return;
        var p = r.Patients[0];
        panel.find('[data-field]').each(function () {
            var f = $(this).data('field');
            if (p[f] !== null && p[f] !== undefined && p[f] !== '') $(this).val(f === 'DOB' ? bookingIn.jsonDate(p[f]) : p[f]);
        });
        if (r.WardId) bookingIn.form().find('[name="WardId"]').val(r.WardId);
        panel.find('.duplicate').toggleClass('hidden', p.Duplicate === 0).find('.duplicate-text').text(['', 'same type', 'different type', 'several'][p.Duplicate]);
    });
});

$(document).on('keyup', '.drug-search', function () {
    var target = $($(this).data('target')), q = $(this).val();
    if (q.length < 2) return;
    $.post('/BookingIn/DrugSearch', { q: q, dispensaryid: bookingIn.val('DispensaryId'), prescriptiontypeid: bookingIn.val('PrescriptionTypeId'), wardid: bookingIn.val('WardId') }, function (list) {
        target.empty().append('<option value=""></option>');
        $.each(list || [], function (i, d) { target.append($('<option>').val(d.Key).text(d.Value)); });
    });
});

$(document).on('change', '.drug-choice', function () {
    var panel = $(this).closest('.patient'), table = panel.find('table.drugs'), id = panel.data('patient');
    if (!$(this).val()) return;
    $.get('/BookingIn/AddDrug', { drugid: $(this).val(), patientid: id, containerPrefix: panel.data('prefix'), showdrugs: table.data('showdrugs'), WardID: bookingIn.val('WardId'),
        ShowDoseUnits: bookingIn.form().data('doseunits'), ShowDoseFrequency: bookingIn.form().data('dosefrequency') }, function (html) {
        table.find('tbody').append(html);
        if (table.data('showdrugs') == 1) $('#newDrugFooter' + id).addClass('hidden');
    });
    $(this).empty();
});

$(document).on('click', '.remove-row', function () {
    var row = $(this).closest('tr.drug, tr.batch, .note');
    if (row.is('tr.drug')) $('#' + row.data('footer')).removeClass('hidden');
    row.remove();
});

$(document).on('click', '.add-note', function () {
    var id = $(this).closest('.input-group').find('.note-choice').val();
    if (id) $.get('/BookingIn/AddNote', { noteid: id, prescriptionid: bookingIn.val('BookingInViewModelID'), prescriptiontypeid: bookingIn.val('PrescriptionTypeId') }, function (html) { $('#notes').append(html); });
});

$(document).on('change', '#batchType', function () {
    $.get('/BookingIn/ShowDosesForPrescriptionType', { prescriptiontypeid: $(this).val() }, function (show) { $('#batchDoses').toggleClass('hidden', show !== 'True'); });
});

$(document).on('click', '#addBatch', function () {
    var data = $('#batches :input').serialize().replace(/(^|&)Batches/g, '$1ExistingBatches');
    data += '&' + $.param({ Doses: $('#batchDoses').val(), DrugID: $('#batchDrug').val(), PrescriptionTypeID: $('#batchType').val(), Requested: $('#batchRequested').val(), Index: $('#batches tr.batch').length, DispensaryID: bookingIn.val('DispensaryId') });
    $.post('/BookingIn/AddBatch', data, function (html) { $('#batches').html(html); });
});
