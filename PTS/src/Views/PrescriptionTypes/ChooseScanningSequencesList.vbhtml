@ModelType IEnumerable(Of Activity)
@For Each a In Model
    @<div class="radio"><label><input type="radio" name="activityId" value="@a.ActivityID" /> @a.Description</label></div>
Next
