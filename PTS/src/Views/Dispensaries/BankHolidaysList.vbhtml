@ModelType List(Of DispensaryBankHoliday)
<table class="table table-condensed">
    @For Each h In Model
        @<tr><td>@h.Date.ToString("yyyy-MM-dd")</td>
            <td class="text-right"><button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveBankHolidayFromDispensary", "Dispensaries")" data-args='{"dispensaryBankHolidayId":@h.DispensaryBankHolidayID}' data-target="#dispHolidays">remove</button></td></tr>
    Next
</table>
