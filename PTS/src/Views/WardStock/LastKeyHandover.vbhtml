@ModelType Date
Last key handover: @(If(Model = Date.MinValue, "none recorded", Model.ToString("dd/MM/yyyy HH:mm")))
