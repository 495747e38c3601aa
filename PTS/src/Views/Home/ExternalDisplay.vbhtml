@ModelType IEnumerable(Of SimplePrescriptionAPI)
@Html.Partial("_PrescriptionList", Model)
