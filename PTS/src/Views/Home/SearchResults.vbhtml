@ModelType List(Of SimplePrescriptionAPI)
<p class="small text-muted">@Model.Count found in the last @ViewBag.noOfDays days.</p>
@Html.Partial("_PrescriptionList", Model)
