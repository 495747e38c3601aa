@ModelType IEnumerable(Of Activity)
@For Each a In If(Model, New List(Of Activity))
    @<div class="checkbox"><label><input type="checkbox" name="activityIds" value="@a.ActivityID" /> @a.Description</label></div>
Next
