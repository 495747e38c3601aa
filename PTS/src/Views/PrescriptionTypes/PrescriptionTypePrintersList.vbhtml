@ModelType List(Of SelectListItem)
<label>Automatic printer</label>
<select name="printerId" class="form-control input-sm">
    <option value="0">None</option>
    @For Each p In Model
        @<option value="@p.Value">@p.Text</option>
    Next
</select>
