@ModelType CDCreateUserViewModel
<div class="modal-header"><button type="button" class="close" data-dismiss="modal">&times;</button>
    <h4 class="modal-title">New CD user@(If(Model.Ward IsNot Nothing, " for " & Model.Ward.Description, ""))@(If(Model.JobRole IsNot Nothing, " (" & Model.JobRole.Description & ")", ""))</h4></div>
@Using Html.BeginForm("CreateCDUser", "WardStock", FormMethod.Post, New With {.class = "ws-form", .data_ws_replace = "1"})
    @<div class="modal-body">
        @Html.ValidationSummary(False, "", New With {.class = "text-danger"})
        @Html.HiddenFor(Function(m) m.WardID)
        @Html.HiddenFor(Function(m) m.JobRoleID)
        @Html.HiddenFor(Function(m) m.CDSOPURL)
        @For Each f In {"CDCreateUserViewModelID", "Name", "EMail", "ProfRegNo"}
            @<div class="form-group">@Html.Label(f)@Html.TextBox(f, Nothing, New With {.class = "form-control"})</div>
        Next
        <div class="form-group">@Html.LabelFor(Function(m) m.Password)@Html.PasswordFor(Function(m) m.Password, New With {.class = "form-control"})</div>
        <div class="form-group">@Html.LabelFor(Function(m) m.WitnessName)
            <input class="form-control" data-ws-search="@Url.Action("UserSearch", New With {.permission = "CDCREATEUSER"})" data-ws-values="WITNESS,BOTH,SELF" data-ws-target="#wsCDWitness" placeholder="Search by name" />
            <select class="form-control" id="wsCDWitness" name="WitnessID" data-ws-name="WitnessName">
                @If Not String.IsNullOrEmpty(Model.WitnessID) Then
                    @<option value="@Model.WitnessID">@Model.WitnessName</option>
                End If
            </select>
            @Html.HiddenFor(Function(m) m.WitnessName)</div>
        <div class="form-group">@Html.LabelFor(Function(m) m.WitnessPassword)@Html.PasswordFor(Function(m) m.WitnessPassword, New With {.class = "form-control"})</div>
        <div class="checkbox"><label><input type="checkbox" name="ReadCDSOP" value="true" @(If(Model.ReadCDSOP, "checked", "")) /> @Html.DisplayNameFor(Function(m) m.ReadCDSOP)</label>
            @If Model.CDSOPURL <> "" Then
                @<a href="@Model.CDSOPURL" target="_blank">Read the procedure</a>
            End If
        </div>
        <p class="ws-message text-danger"></p>
    </div>
    @<div class="modal-footer"><button type="submit" class="btn btn-primary">Create user</button></div>
End Using
