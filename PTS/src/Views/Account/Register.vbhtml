@ModelType RegisterViewModel
@Code
    ViewBag.Title = "Register"
End Code
<h2>@ViewBag.Title</h2>
@Using Html.BeginForm("Register", "Account", FormMethod.Post, New With {.class = "col-md-6"})
    @Html.AntiForgeryToken()
    @Html.ValidationSummary("", New With {.class = "text-danger"})
    @<div class="form-group">@Html.LabelFor(Function(m) m.Name) @Html.TextBoxFor(Function(m) m.Name, New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.Email) @Html.TextBoxFor(Function(m) m.Email, New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.Password) @Html.PasswordFor(Function(m) m.Password, New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.ConfirmPassword) @Html.PasswordFor(Function(m) m.ConfirmPassword, New With {.class = "form-control"})</div>
    @<div class="form-group"><label>Windows logon (optional)</label> @Html.TextBoxFor(Function(m) m.WindowsLogon, New With {.class = "form-control"})</div>
    @<fieldset class="form-group">
        <legend>Wards</legend>
        @For Each d As Dispensary In ViewBag.Dispensaries
            @<p><strong>@d.Description</strong></p>
            @For Each w In d.Wards
                @<div>
                    <label class="checkbox-inline"><input type="checkbox" class="ward" value="@w.WardID" /> @w.Ward.Description</label>
                    <label class="radio-inline"><input type="radio" name="DefaultWardID" value="@w.WardID" /> default</label>
                </div>
            Next
        Next
        @Html.HiddenFor(Function(m) m.WardIDs)
    </fieldset>
    @<button type="submit" class="btn btn-primary" onclick="$('#WardIDs').val($('.ward:checked').map(function () { return this.value; }).get().join(','));">Register</button>
End Using
