@ModelType List(Of RegistrationConfirmationViewModel)
<h3>Registrations</h3>
@Using Html.BeginForm("RegisterUsers", "Users", FormMethod.Post, New With {.class = "admin-form", .data_then = "none"})
    @For i = 0 To Model.Count - 1
        Dim r = Model(i)
        Dim logons = r.RegistrationOptions.Where(Function(o) o.RegistrationType = RegistrationConfirmationViewModel.RegistrationTypes.AllocateLogonToExistingUser).ToList
        @<fieldset>
            <legend>@r.Name @r.WindowsLogon</legend>
            <input type="hidden" name="regusers[@i].RegistrationConfirmationViewModelId" value="@r.RegistrationConfirmationViewModelId" />
            <input type="hidden" name="regusers[@i].WindowsLogon" value="@r.WindowsLogon" />
            @For Each o In r.RegistrationOptions.Except(logons)
                @<div class="radio"><label><input type="radio" name="regusers[@i].RegistrationType" value="@o.RegistrationType" /> @o.Description</label></div>
            Next
            @If logons.Any Then
                @<div class="radio"><label><input type="radio" name="regusers[@i].RegistrationType" value="AllocateLogonToExistingUser" /> Give the Windows logon to</label>
                    <select name="regusers[@i].AssociatedUserId" class="form-control">
                        @For Each o In logons
                            @<option value="@o.AssociatedUserId">@o.Description</option>
                        Next
                    </select></div>
            End If
        </fieldset>
    Next
    @<button type="submit" class="btn btn-primary">Done</button>
End Using
