<div class="admin-pick admin-chooser well form-inline">
    <input type="date" name="BankHoliday" class="form-control" />
    <button class="btn btn-primary" data-post="@Url.Action("AddBankHolidayToDispensary", "Dispensaries")" data-target="#dispHolidays">Add</button>
</div>
