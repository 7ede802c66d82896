Imports System.Collections.Generic
Imports System.Data.Entity
Imports System.Data.Entity.Validation
Imports System.Linq
Imports System.Web
Imports System.Web.Mvc
Imports Newtonsoft.Json
Imports RGPD_MVC.Controllers_Incident
Imports System.IO

Namespace Controllers_Incident
''' <summary>
''' MVC controller for data-breach incidents: lists them as JSON, shows details, creates and edits
''' them with an optional PDF attachment, and serves stored attachments for download.
''' </summary>
Public Class IncidentController
	Inherits System.Web.Mvc.Controller

	''' <summary>
	''' One context per controller instance, which ASP.NET MVC creates per request, so every action
	''' in a request reads and saves through the same change tracker.
	''' </summary>
	Private ctxIncident As IncidentContext = New IncidentContext()
    ''' <summary>
    ''' Used only by the Create POST, after the new incident has been saved.
    ''' </summary>
    Private mail As Notification = New Notification()
    ''' <summary>
    ''' Shared logger keyed on the declaring type; every action prefixes its messages with the
    ''' session value "Usr", so that session entry must exist.
    ''' </summary>
    Public Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)


    ''' <summary>
    ''' Builds the incident list for the session user, turns each incident into a JsonIncident with
    ''' names resolved from the registre context, and returns it serialized. Each incident costs two
    ''' Find lookups, one for the agent and one for the service.
    ''' </summary>
    Function Index(ByVal idService As Long?) As JsonResult
		log.Info(Session("Usr").ToString() & " :Navigation vers l'index des incidents déclaré." & IIf(idService.GetValueOrDefault() > 0, " Pour le service d'ID :" & idService, String.Empty))
		Dim json As Object = Nothing

        Dim user As Utilisateur = Session("Utilisateur")
        Dim list As List(Of Incident) = Nothing
        Dim jsonList As New List(Of JsonIncident)

        Dim ctxRegistreTraitement As New RegistreTraitementContext

        ' Role ids 1 and 2 see only the incidents they encoded themselves; idService is ignored
        ' for them.
        If user.Role.Id = 1 OrElse user.Role.Id = 2 Then

            list = (From x In ctxIncident.Incident Where x.IdAgent = user.Id).ToList

		Else
			' Comparing a Nothing Long? with 0 yields Nothing, which If treats as False, so a
			' missing idService returns every incident, the same as 0.
			If idService > 0 Then
				list = (From x In ctxIncident.Incident Where x.IdService = idService).ToList
			Else
				list = (From x In ctxIncident.Incident).ToList
			End If
		End If

		For Each incid In list

            jsonList.Add(New JsonIncident With {
                .Id = incid.Id,
            .NomIncident = incid.Nom,
            .DateCrea = incid.DateCreation,
            .AgentEncodeur = ctxRegistreTraitement.Utilisateur.Find(incid.IdAgent).DisplayName,
            .Service = ctxRegistreTraitement.Service.Find(incid.IdService).Libelle})

		Next

		' The list is serialized here to a string and then stored as Data, so the JsonResult
		' encodes that string again: the client receives a quoted JSON string it must parse a
		' second time.
		json = JsonConvert.SerializeObject(jsonList, Newtonsoft.Json.Formatting.None, New JsonSerializerSettings() With {
            .PreserveReferencesHandling = PreserveReferencesHandling.None,
            .ReferenceLoopHandling = ReferenceLoopHandling.Ignore})

		Dim result As New JsonResult
		result.Data = json
		result.JsonRequestBehavior = JsonRequestBehavior.AllowGet
		' Raises the serializer's length cap so a long incident list is not rejected.
		result.MaxJsonLength = Int32.MaxValue
        Return result

    End Function

	''' <summary>
	''' Accepts either an app-relative path starting with "~" (as stored in FichierIncident.Path) or
	''' a physical path, and serves it only if it resolves inside the FichierIncident folder.
	''' </summary>
	Function Download(ByVal param As String) As ActionResult
		' The trailing separator keeps a sibling folder from passing the prefix test: with base
		' "…\FichierIncident\", "…\FichierIncidentOld\a.pdf" does not match.
		Dim baseDir As String = Path.GetFullPath(Server.MapPath("~/FichierIncident")).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
		Dim physicalPath As String = If(param.StartsWith("~"), Server.MapPath(param), param)
		' GetFullPath collapses ".." segments before the check, so
		' "~/FichierIncident/../Web.config" resolves outside the base folder and gets a 404.
		Dim fullPath As String = Path.GetFullPath(physicalPath)
		If Not fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
			Return HttpNotFound()
		End If
		' Download name is the text after the last "/"; with no "/", LastIndexOf returns -1 and
		' the whole param is used.
		Dim fileName = param.Substring(param.LastIndexOf("/") + 1)
		Return File(fullPath, System.Net.Mime.MediaTypeNames.Application.Octet, fileName)
	End Function

    Function Details(id As Integer) As ActionResult
		log.Info(Session("Usr").ToString() & " :Navigation vers le Détail d'un incident, ID :" & id)

		Dim incident = ctxIncident.Incident.FirstOrDefault(Function(x) x.Id = id)

		' The three lookup lists feed the form's drop-downs and must be set again on every path
		' that returns a view, because they are not posted back.
		ViewBag.LieuIncident = ctxIncident.LieuIncident.ToList
		ViewBag.CauseIncident = ctxIncident.CauseIncident.ToList
		ViewBag.TypeIncident = ctxIncident.TypeIncident.ToList
		' Holds the attachment record itself (or Nothing when none matches), not just its path.
		ViewBag.CheminFichier = ctxIncident.FichierIncident.FirstOrDefault(Function(x) x.Id = incident.IdFichierIncident)
		Return View(incident)

	End Function

	''' <summary>
	''' Pre-fills the new incident with the session user's id and service, so the encoding agent and
	''' service come from the session.
	''' </summary>
	Function Create() As ActionResult

		log.Info(Session("Usr").ToString() + " :Navigation vers la page de création d'un nouvel incident.")

		Dim user As Utilisateur = Session("Utilisateur")

		ViewBag.LieuIncident = ctxIncident.LieuIncident.ToList
		ViewBag.CauseIncident = ctxIncident.CauseIncident.ToList
		ViewBag.TypeIncident = ctxIncident.TypeIncident.ToList
        Return View(New Incident With {.IdAgent = user.Id,
            .IdService = user.IdService})

	End Function

	<HttpPost()>
    Function Create(incid As Incident, typeIncident() As String, txtAutre As String, ByVal file As HttpPostedFileBase) As ActionResult
        log.Info(Session("Usr").ToString() + " :Création d'un nouvel incident :" + incid.Nom)
		Dim id As Long = 0
        Dim user As Utilisateur = Session("Utilisateur")
        Dim ctxRegistreTraitement As New RegistreTraitementContext

        Dim fichier As FichierIncident = Nothing
        Dim pdfName As String = String.Empty
        Dim chemin As String = String.Empty
        Try
            ' Dropped from validation because the types are handled from the typeIncident array
            ' below.
            ModelState.Remove("IdTypeIncident")

            If ModelState.IsValid Then
                ' Only files with a .pdf extension (any case) are stored; any other upload is
                ' ignored without an error.
                If Not file Is Nothing AndAlso Path.GetExtension(file.FileName).ToLowerInvariant() = ".pdf" Then
                    pdfName = Path.GetFileName(file.FileName)
					'Teste si il y a des doublons de noms de fichiers dans le dossier PDF
					Dim lstPDF As String() = Directory.GetFiles(Server.MapPath("~/FichierIncident"))
					Dim cpt As Integer = 0
					' Suffixes accumulate: if "rapport.pdf" exists the name becomes
					' "rapport_(1).pdf"; if that exists too, "_(2)" is inserted into the already
					' changed name, giving "rapport_(1)_(2).pdf".
					While lstPDF.Contains(Server.MapPath("~/FichierIncident/" & pdfName))
						cpt += 1
                        pdfName = pdfName.Insert(pdfName.LastIndexOf(".pdf", StringComparison.OrdinalIgnoreCase), "_(" & cpt & ")")
                    End While
                    chemin = System.IO.Path.Combine(Server.MapPath("~/FichierIncident"), pdfName)
                    file.SaveAs(chemin)
                    fichier = New FichierIncident() With {.Nom = pdfName, .Path = "~/FichierIncident/" & pdfName}
                    ctxIncident.FichierIncident.Add(fichier)
                End If

                If Not fichier Is Nothing Then
                    incid.IdFichierIncident = fichier.Id
                End If

                If Not typeIncident Is Nothing Then
                    For Each itm In typeIncident
                        ' A value that fails to parse sets id to 0 and is skipped, as is any
                        ' non-positive id; a repeated id adds a second link row.
                        Long.TryParse(itm, id)
                        If id > 0 Then
                            ' Types whose label contains "autre" in any case receive the free
                            ' text; every such type in the same post gets the same txtAutre.
                            If ctxIncident.TypeIncident.FirstOrDefault(Function(x) x.Id = id).Libelle.ToLower.Contains("autre") Then
                                incid.TypeIncident_Incident.Add(New TypeIncident_Incident() With {.IdTypeIncident = id, .TxtAutre = txtAutre})
                            Else
                                incid.TypeIncident_Incident.Add(New TypeIncident_Incident() With {.IdTypeIncident = id})
                            End If
                        End If
                    Next
                End If

                ctxIncident.Incident.Add(incid)
                ' A single save persists the incident, its type links and the new file record
                ' together.
                ctxIncident.SaveChanges()

                ' Notifies, from the session user's logon name, the first user found with IdRole
                ' 3.
                mail.sendMail(Session("Utilisateur").LogonName.ToString, ctxRegistreTraitement.Utilisateur.FirstOrDefault(Function(x) x.IdRole = 3).LogonName.ToString, incid.Nom, "Incident")

                ' Success goes to the Traitement controller's index, not to this controller's.
                Return RedirectToAction("Index", "Traitement")
            Else

                ViewBag.LieuIncident = ctxIncident.LieuIncident.ToList
                ViewBag.CauseIncident = ctxIncident.CauseIncident.ToList
                ViewBag.TypeIncident = ctxIncident.TypeIncident.ToList
                Return View(incid)

            End If
        Catch ex As DbEntityValidationException
            Dim errorMessages As String = String.Empty
            ' Flattens every entity's validation errors into one log message before the form is
            ' shown again.
            For Each [error] In ex.EntityValidationErrors
                errorMessages += "Entity of type  " & [error].Entry.Entity.[GetType]().Name & "  in state  " & [error].Entry.State & " has the following validation errors:"
                For Each validationError In [error].ValidationErrors
                    errorMessages += "- Property:  " & validationError.PropertyName & ", Error:  " & validationError.ErrorMessage & " "
                Next
            Next
            log.Fatal(errorMessages, ex)
            ViewBag.LieuIncident = ctxIncident.LieuIncident.ToList
            ViewBag.CauseIncident = ctxIncident.CauseIncident.ToList
            ViewBag.TypeIncident = ctxIncident.TypeIncident.ToList
            Return View(incid)
        Catch ex As Exception
            ' Logs the inner exception text as well, since Entity Framework often wraps the
            ' database error there.
            log.Fatal("Erreur lors de la création d'un nouvel incident :" + incid.Nom + Environment.NewLine + "Inner exception :" + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
            ViewBag.LieuIncident = ctxIncident.LieuIncident.ToList
            ViewBag.CauseIncident = ctxIncident.CauseIncident.ToList
            ViewBag.TypeIncident = ctxIncident.TypeIncident.ToList
            Return View(incid)
        End Try

	End Function

	''' <summary>
	''' Loads the incident and the same lookup data as Details, for the edit form.
	''' </summary>
	Function Edit(id As Integer) As ActionResult

		Dim incident = ctxIncident.Incident.FirstOrDefault(Function(x) x.Id = id)

		log.Info(Session("Usr").ToString() + " :Navigation vers la page Edition d'un incident :" + incident.Nom)

        ViewBag.LieuIncident = ctxIncident.LieuIncident.ToList
        ViewBag.CauseIncident = ctxIncident.CauseIncident.ToList
        ViewBag.TypeIncident = ctxIncident.TypeIncident.ToList
        ViewBag.CheminFichier = ctxIncident.FichierIncident.FirstOrDefault(Function(x) x.Id = incident.IdFichierIncident)
		Return View(incident)

	End Function

	<HttpPost()>
    Function Edit(ByVal id As Integer, incid As Incident, typeIncident() As String, txtAutre As String, ByVal file As HttpPostedFileBase) As ActionResult
        Dim id2 As Long = 0
        Dim incident = ctxIncident.Incident.FirstOrDefault(Function(x) x.Id = id)

		' The null-conditional operators let this log line run when no incident has that id; that
		' case then takes the invalid-model branch.
		log.Info(Session("Usr").ToString() & " :Edition de l'incident :" & incident?.Nom & " | ID :" & incident?.Id)
        Dim fichier As FichierIncident = Nothing
        Dim pdfName As String = String.Empty
        Dim chemin As String = String.Empty
        Try
			ModelState.Remove("IdTypeIncident")

			If Not incident Is Nothing AndAlso ModelState.IsValid Then
                'pdf name
                If Not file Is Nothing AndAlso Path.GetExtension(file.FileName).ToLowerInvariant() = ".pdf" Then
                    pdfName = Path.GetFileName(file.FileName)
					'Teste si il y a des doublons de noms de fichiers dans le dossier PDF
					Dim lstPDF As String() = Directory.GetFiles(Server.MapPath("~/FichierIncident"))
					Dim cpt As Integer = 0
					While lstPDF.Contains(Server.MapPath("~/FichierIncident/" & pdfName))
						cpt += 1
                        pdfName = pdfName.Insert(pdfName.LastIndexOf(".pdf", StringComparison.OrdinalIgnoreCase), "_(" & cpt & ")")
                    End While
                    chemin = System.IO.Path.Combine(Server.MapPath("~/FichierIncident"), pdfName)
                    file.SaveAs(chemin)
                    fichier = New FichierIncident() With {.Nom = pdfName, .Path = "~/FichierIncident/" & pdfName}
					ctxIncident.FichierIncident.Add(fichier)
				End If
				' Existing type links are removed and committed before being rebuilt from the
				' post, so an absent typeIncident leaves the incident with no types. This save
				' also inserts any new file record, which gives fichier.Id its value before it is
				' assigned below.
				ctxIncident.TypeIncident_Incident.RemoveRange(incident.TypeIncident_Incident.ToList())
				ctxIncident.SaveChanges()

				If Not fichier Is Nothing Then
					incident.IdFichierIncident = fichier.Id
				End If

                incident.CommentaireDPO = incid.CommentaireDPO
                incident.DateConstat = incid.DateConstat
                incident.DateIncident = incid.DateIncident
                incident.DateInfoAutorite = incid.DateInfoAutorite
                incident.DateInfoPersConcerne = incid.DateInfoPersConcerne
                incident.Description = incid.Description
                incident.IdCauseIncident = incid.IdCauseIncident
                incident.IdLieuIncident = incid.IdLieuIncident
                incident.IsInfoAutorite = incid.IsInfoAutorite
                incident.IsInfoPersConcerne = incid.IsInfoPersConcerne
                incident.Nom = incid.Nom
                incident.TxtDescrLieuIncident = incid.TxtDescrLieuIncident
                incident.TxtInfoPersConcerne = incid.TxtInfoPersConcerne

                If Not typeIncident Is Nothing Then
                    For Each itm In typeIncident

                        ' Same parsing rules as in Create: unparsable or non-positive ids are
                        ' skipped.
                        Long.TryParse(itm, id2)
                        If id2 > 0 Then
                            If ctxIncident.TypeIncident.FirstOrDefault(Function(x) x.Id = id2).Libelle.ToLower.Contains("autre") Then
                                incident.TypeIncident_Incident.Add(New TypeIncident_Incident() With {.IdTypeIncident = id2, .TxtAutre = txtAutre})
                            Else
                                incident.TypeIncident_Incident.Add(New TypeIncident_Incident() With {.IdTypeIncident = id2})
                            End If
                        End If
                    Next
                End If

				' Second, separate save for the copied fields and new links; the link removal
				' above was already committed on its own.
				ctxIncident.SaveChanges()
                Return RedirectToAction("Index", "Traitement")
            Else
                log.Error("Le modèle n'est pas valide.")
                ViewBag.LieuIncident = ctxIncident.LieuIncident.ToList
                ViewBag.CauseIncident = ctxIncident.CauseIncident.ToList
                ViewBag.TypeIncident = ctxIncident.TypeIncident.ToList
                Return View(incid)
            End If
        Catch ex As DbEntityValidationException
            Dim errorMessages As String = String.Empty
            For Each [error] In ex.EntityValidationErrors
                errorMessages += "Entity of type  " & [error].Entry.Entity.[GetType]().Name & "  in state  " & [error].Entry.State & " has the following validation errors:"
                For Each validationError In [error].ValidationErrors
                    errorMessages += "- Property:  " & validationError.PropertyName & ", Error:  " & validationError.ErrorMessage & " "
                Next
            Next
            log.Fatal(errorMessages, ex)
            ViewBag.LieuIncident = ctxIncident.LieuIncident.ToList
            ViewBag.CauseIncident = ctxIncident.CauseIncident.ToList
            ViewBag.TypeIncident = ctxIncident.TypeIncident.ToList
            Return View(incid)
        Catch ex As Exception
			log.Fatal("Erreur lors de l'édition d'un incident :" & incident.Nom & " | ID:" & incident.Id)
            ViewBag.LieuIncident = ctxIncident.LieuIncident.ToList
            ViewBag.CauseIncident = ctxIncident.CauseIncident.ToList
            ViewBag.TypeIncident = ctxIncident.TypeIncident.ToList
            Return View(incid)
        End Try

	End Function

	Function Delete(id As Integer) As ActionResult

		Return View()
	End Function

	' POST: /Incident/Delete/5
	<HttpPost()>
	Function Delete(id As Integer, collection As FormCollection) As ActionResult

		Try

			Return RedirectToAction("Index")
		Catch
			Return View()
		End Try
	End Function

End Class
End Namespace
