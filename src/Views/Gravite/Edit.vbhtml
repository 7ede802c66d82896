@ModelType List(Of Gravite)
@Code
    ViewBag.Title = "Modifier les gravités"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupEdit", Model)
