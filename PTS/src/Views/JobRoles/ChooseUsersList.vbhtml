@ModelType IEnumerable(Of PTSUser)
@For Each u In Model
    @<div class="checkbox"><label><input type="checkbox" name="userIds" value="@u.Id" /> @u.Name (@u.UserName)</label></div>
Next
