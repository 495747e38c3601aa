@ModelType IEnumerable(Of Dispensary)
@For Each d In Model
    @<div class="radio"><label><input type="radio" name="dispensaryId" value="@d.DispensaryID" /> @d.Description</label>
        @If ViewBag.ShowPrinters Then
            @<button type="button" class="btn btn-link btn-xs" data-url="/PrescriptionTypes/GetDispensaryPrinterList?prescriptionTypeID=@ViewBag.prescriptionTypeId&amp;dispensaryID=@d.DispensaryID" data-method="GET" data-target="#ptPrinters">printers</button>
        End If
    </div>
Next
