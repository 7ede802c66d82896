@* Messages of a lookup Create page: the addition just made (shown once) and the duplicate label. *@
@If Session("Ajout") IsNot Nothing Then
    @<p class="succes">L'entrée a été ajoutée.</p>
    Session.Remove("Ajout")
End If
@If ViewBag.IsPresent IsNot Nothing Then
    @<p class="erreur">@ViewBag.IsPresent</p>
End If
