@Code
    ViewBag.Title = "Error"
End Code
<h2 class="text-danger">Error.</h2>
<h3 class="text-danger">An error occurred while processing your request.</h3>
