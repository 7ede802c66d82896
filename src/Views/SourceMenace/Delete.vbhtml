@ModelType List(Of SourceMenace)
@Code
    ViewBag.Title = "Supprimer une source de menace"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupDelete", Model)
