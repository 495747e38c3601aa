@Code
    ViewBag.Title = "Locked out"
End Code
<h2 class="text-danger">This account has been locked out, please try again later.</h2>
