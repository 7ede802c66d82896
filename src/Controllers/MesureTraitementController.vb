Imports System.Data.Entity
Imports System.IO
Imports System.Web
Imports System.Web.Mvc
Imports log4net
Imports System.Reflection

Namespace Controllers
''' <summary>
''' Controller for the measures (MesureTraitement rows) attached to one Traitement. It shows,
''' creates and edits them, stores uploaded files under ~/Fichier/&lt;service Libelle&gt;, and turns
''' each submit button into a redirect to a page of another controller. All actions share the
''' context field, so entities loaded in an action are tracked there and one SaveChanges persists
''' every change made to them.
''' </summary>
Public Class MesureTraitementController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' One context per controller instance. Collections reached through navigation properties of an
    ''' entity loaded here (trt.MesureTraitement, trt.Fichier) are saved by SaveChanges on this same
    ''' context.
    ''' </summary>
    Private context As New RegistreTraitementContext
    ''' <summary>
    ''' Used only by Test, to notify the agent who encoded the Traitement when it is sent back,
    ''' marked for modification or validated.
    ''' </summary>
    Private email As New Notification
    ''' <summary>
    ''' Shared logger named after the declaring type. Every action prefixes its messages with the
    ''' current user taken from Session("Usr").
    ''' </summary>
    Public Shared ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ' GET: MesureTraitement
    Function Index() As ActionResult

        ' Expects Session("Usr") to be set earlier. If it is Nothing, the late-bound ToString
        ' raises a NullReferenceException, and every action that logs this way fails the same way.
        log.Info(Session("Usr").ToString & " :" & "Navigation vers la page des mesures prises contre les risques.")
        Return View()

    End Function

    ' GET: Mesure/Details/5
    Function Details(ByVal id As Integer) As ActionResult
        ' The Traitement id is read from the route values and implicitly converted to Long. The id
        ' parameter holds the same route value but is not read.
        Dim idTraitement As Long = RouteData.Values("id")

        log.Info(Session("Usr").ToString & " : Navigation vers le détail des mesures prises contre les risques pour le traitement :" & idTraitement)

        ' The measure catalogue, sorted by Type descending, then by Titre. The actions set it
        ' before returning a view so the view can offer the list of choices.
        ViewBag.Mesure = context.Mesure.OrderByDescending(Function(x) x.Type).ThenBy(Function(x) x.Titre).ToList

        ' FirstOrDefault returns Nothing for an unknown id, so the Traitement must exist.
        ' Otherwise reading .MesureTraitement throws.
        Dim msrTraitement As List(Of MesureTraitement) = context.Traitement.FirstOrDefault(Function(x) x.Id = idTraitement).MesureTraitement.ToList()

        ' Both the name and the entity are kept in session for later pages. Each line runs its own
        ' query for the same row.
        Session("TrtNom") = context.Traitement.FirstOrDefault(Function(x) x.Id = idTraitement).Nom
        Session("Trt") = context.Traitement.FirstOrDefault(Function(x) x.Id = idTraitement)
        ViewBag.MsrChoix = msrTraitement
        ' With no measure, the view gets no model. Otherwise the first measure is the model, and
        ' the full list travels in ViewBag.MsrChoix.
        If msrTraitement.Count = 0 Then
            Return View()
        End If
        Return View(msrTraitement(0))

    End Function

    ''' <summary>
    ''' Review form handler. Only the clicked submit button posts a non-empty value, so the order of
    ''' the checks below sets the priority: back to the list, send back, request modification,
    ''' validate, then the navigation buttons, with DisparitionDonnee as the fallback.
    ''' </summary>
    <HttpPost()>
    Function Test(ByVal id As Integer, ByVal PrcpFond As String, ByVal Msrprevue As String, ByVal AccIll As String, ByVal ModNonDesi As String, ByVal DispDonn As String, ByVal Precedent As String, ByVal Suivant As String, ByVal retourAcc As String, ByVal Amodif As String, ByVal Valide As String, ByVal retourModif As String) As ActionResult
        ' Loaded first because every branch except retourAcc reads or changes it.
        Dim trt As Traitement = context.Traitement.FirstOrDefault(Function(x) x.Id = id)


        If Not String.IsNullOrEmpty(retourAcc) Then
            Return RedirectToAction("Index", "Traitement")
        End If


        ' Send-back branch. It clears IsValid, sets ToModify, and mails the Utilisateur whose
        ' DisplayName equals trt.AgentEncodeur. The mail is sent before SaveChanges, so an
        ' exception from sendMail or from the recipient lookup leaves the flags unsaved.
        If Not String.IsNullOrEmpty(retourModif) Then
            trt.IsValid = False
            trt.ToModify = True

            ' Session("Utilisateur") is read late-bound here. Elsewhere it is cast to Utilisateur;
            ' either way it must hold a user object.
            email.sendMail(Session("Utilisateur").LogonName.ToString, context.Utilisateur.FirstOrDefault(Function(x) x.DisplayName = trt.AgentEncodeur).LogonName.ToString, trt.Nom.ToString, "Modification")
            context.SaveChanges()
            Return RedirectToAction("Index", "Traitement")
        End If

        ' Modification request. Role 2 clears its own ToControlContact flag and role 3 clears
        ' ToControlDPD. Any other role changes neither control flag but still sets ToModify and
        ' sends the mail.
        If Not String.IsNullOrEmpty(Amodif) Then

            Select Case CType(Session("Utilisateur"), Utilisateur).Role.Id

                Case 2
                    trt.ToControlContact = False

                Case 3
                    trt.ToControlDPD = False


            End Select

            email.sendMail(Session("Utilisateur").LogonName.ToString, context.Utilisateur.FirstOrDefault(Function(x) x.DisplayName = trt.AgentEncodeur).LogonName.ToString, trt.Nom.ToString, "Modification")
            trt.ToModify = True
            context.SaveChanges()
            Return RedirectToAction("Index", "Traitement")
        End If

        ' Validation moves the Traitement along its review chain. Role 2 hands it from the contact
        ' step to the DPD step, and role 3 ends the chain with IsValid = True. For example,
        ' validation by role 2 and then by role 3 leaves both control flags False and IsValid
        ' True. Other roles only trigger the mail.
        If Not String.IsNullOrEmpty(Valide) Then

            Select Case CType(Session("Utilisateur"), Utilisateur).Role.Id

                Case 2
                    trt.ToControlContact = False
                    trt.ToControlDPD = True

                Case 3
                    trt.ToControlDPD = False
                    trt.IsValid = True

            End Select
            email.sendMail(Session("Utilisateur").LogonName.ToString, context.Utilisateur.FirstOrDefault(Function(x) x.DisplayName = trt.AgentEncodeur).LogonName.ToString, trt.Nom.ToString, "Validation")
            context.SaveChanges()
            Return RedirectToAction("Index", "Traitement")

        End If

        ' Refreshed so that the detail page reached through the redirects below shows this
        ' Traitement.
        Session("TrtNom") = trt.Nom
        Session("Trt") = trt


        ' Navigation buttons lead to the Details action of the matching step controller. Suivant
        ' goes to AccesIllegitime, the next step; Precedent and PrcpFond go back to the Traitement
        ' itself.
        If Not String.IsNullOrEmpty(Msrprevue) Then
            Return RedirectToAction("Details", "MesureTraitement", New With {.id = id})
        End If

        If Not String.IsNullOrEmpty(AccIll) Then
            Return RedirectToAction("Details", "AccesIllegitime", New With {.id = id})
        End If

        If Not String.IsNullOrEmpty(ModNonDesi) Then
            Return RedirectToAction("Details", "ModificationNonDesiree", New With {.id = id})
        End If

        If Not String.IsNullOrEmpty(DispDonn) Then
            Return RedirectToAction("Details", "DisparitionDonnee", New With {.id = id})
        End If

        If Not String.IsNullOrEmpty(Precedent) Then
            Return RedirectToAction("Details", "Traitement", New With {.id = id})
        End If

        If Not String.IsNullOrEmpty(Suivant) Then
            Return RedirectToAction("Details", "AccesIllegitime", New With {.id = id})
        End If

        If Not String.IsNullOrEmpty(PrcpFond) Then
            Return RedirectToAction("Details", "Traitement", New With {.id = id})
        End If

        ' Reached when no known button value was posted.
        Return RedirectToAction("Details", "DisparitionDonnee", New With {.id = id})

    End Function

    ' GET: Mesure/Create
    Function Create() As ActionResult
        ViewBag.Mesure = context.Mesure.OrderByDescending(Function(x) x.Type).ThenBy(Function(x) x.Titre).ToList
        ' Same implicit route-value conversion as in Details.
        Dim idTraitement As Long = RouteData.Values("id")

        log.Info(Session("Usr").ToString & " :" & "Navigation vers la page de création des mesures prises contre les risques pour le traitement :" & idTraitement)

        ' Files already attached to this Traitement, listed by the view.
        ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = idTraitement).ToList
        Return View()
    End Function

    ' POST: Mesure/Create
    <HttpPost()>
    Function Create(
        ByVal titreMsr() As String,
        ByVal descrMesure() As String,
        ByVal commMsr() As String,
        ByVal PrcpFond As String,
        ByVal AccIll As String,
        ByVal ModNonDesi As String,
        ByVal DispDonn As String,
        ByVal Suivant As String,
        ByVal Precedent As String,
        ByVal Sauvegarder As String,
        ByVal uploadFile As String,
        ByVal openPDF As String,
        ByVal file As HttpPostedFileBase,
        ByVal collection As FormCollection) As ActionResult

        ' Any exception in this action is logged and answered with the empty Create view. That
        ' view gets only the catalogue, not ViewBag.ListeFichier.
        Try
            Dim idTraitement As Long = RouteData.Values("id")

            log.Info(Session("Usr").ToString & " :" & "Création des mesures contre les risques pour le traitement :" & idTraitement)

            ' The three arrays are posted in parallel: index i of each forms one measure. An
            ' upload may be posted without any measure row, so the alert is shown only when no
            ' upload was requested.
            If titreMsr Is Nothing OrElse descrMesure Is Nothing OrElse commMsr Is Nothing Then

                If String.IsNullOrEmpty(uploadFile) Then
                    log.Warn(Session("Usr").ToString & "")
                    ViewBag.Alert = "Veuillez définir au minimum une mesure."
                    ViewBag.Mesure = context.Mesure.OrderByDescending(Function(x) x.Type).ThenBy(Function(x) x.Titre).ToList
                    Return View()
                End If
            End If
            ' Needed for both the measure rows and the file branch. An unknown id makes the later
            ' member accesses throw into the catch.
            Dim trt As Traitement = context.Traitement.FirstOrDefault(Function(x) x.Id = idTraitement)

            If titreMsr IsNot Nothing Then

                ' Each row is inserted with its own SaveChanges. For example, three titles give
                ' three separate inserts, and a failure on the third keeps the first two.
                ' descrMesure and commMsr must be at least as long as titreMsr.
                For i As Integer = 0 To titreMsr.Count - 1

                    trt.MesureTraitement.Add(New MesureTraitement With {.IdTraitement = idTraitement, .Titre = titreMsr(i), .Explication = descrMesure(i), .Commentaire = commMsr(i)})

                    context.SaveChanges()

                Next
            End If

            ' Upload branch. The measures above are already saved, and the user is sent to Edit
            ' even when no acceptable file was posted.
            If Not String.IsNullOrEmpty(uploadFile) Then

                Dim filePath As String
                Dim fileName As String

                ' Only files accepted by Fichier.EstAutorise are written to disk. Path.GetFileName
                ' drops any client-side directory part of the submitted name.
                If (file IsNot Nothing) AndAlso Fichier.EstAutorise(file.FileName) Then

                    fileName = Path.GetFileName(file.FileName)
                    filePath = Path.Combine(Server.MapPath("~/Fichier"), fileName)

                    ' Files are grouped in one folder per service, named by the service's Libelle.
                    ' The folder is created on first use.
                    If (Directory.Exists(Server.MapPath("~/Fichier/" & trt.Service.Libelle)) = False) Then
                        Directory.CreateDirectory(Server.MapPath("~/Fichier/" & trt.Service.Libelle))
                    End If

                    ' GetAlternatePath picks a name not yet taken, so an existing file is never
                    ' overwritten.
                    filePath = GetAlternatePath("~/Fichier/" & trt.Service.Libelle & "/" & fileName)

                    ' Re-derived from the chosen path so the stored Nom matches the file on disk.
                    ' For example, "a.pdf" becomes "a (1).pdf" when "a.pdf" already exists.
                    fileName = filePath.Substring(filePath.LastIndexOf("/") + 1)

                    file.SaveAs(Server.MapPath(filePath))

                    ' The virtual "~/..." path is stored, not the mapped physical one. DeleteDoc
                    ' maps it again before deleting.
                    trt.Fichier.Add(New Fichier With {.IdTraitement = trt.Id, .Path = filePath, .Nom = fileName})

                    context.SaveChanges()

                    ' Kept in session because the redirect below discards ViewBag.
                    Session("uploadSuccess") = "Fichier uploadé avec succès"

                End If

                ViewBag.Mesure = context.Mesure.OrderByDescending(Function(x) x.Type).ThenBy(Function(x) x.Titre).ToList
                Return RedirectToAction("Edit", "MesureTraitement", New With {.id = trt.Id})

            End If

            ' Save stays on the Create view with the first measure as its model. list(0) needs at
            ' least one measure; an empty list throws into the catch.
            If Not String.IsNullOrEmpty(Sauvegarder) Then
                ViewBag.Mesure = context.Mesure.OrderByDescending(Function(x) x.Type).ThenBy(Function(x) x.Titre).ToList
                Dim list As List(Of MesureTraitement) = context.Traitement.FirstOrDefault(Function(x) x.Id = idTraitement).MesureTraitement.ToList()

                Session("TrtNom") = context.Traitement.FirstOrDefault(Function(x) x.Id = idTraitement).Nom
                ViewBag.MsrChoix = list

                Return View(list(0))
            End If

            ' Step buttons open the Create page of the next risk section for the same Traitement.
            If Not String.IsNullOrEmpty(AccIll) Then
                Return RedirectToAction("Create", "AccesIllegitime", New With {.id = trt.Id})
            End If

            If Not String.IsNullOrEmpty(ModNonDesi) Then
                Return RedirectToAction("Create", "ModificationNonDesiree", New With {.id = trt.Id})
            End If

            If Not String.IsNullOrEmpty(DispDonn) Then
                Return RedirectToAction("Create", "DisparitionDonnee", New With {.id = trt.Id})
            End If

            ' PrcpFond and Precedent both return to the Traitement's own edit page.
            If Not String.IsNullOrEmpty(PrcpFond) Then
                Return RedirectToAction("Edit", "Traitement", New With {.id = trt.Id})
            End If

            If Not String.IsNullOrEmpty(Precedent) Then
                Return RedirectToAction("Edit", "Traitement", New With {.id = trt.Id})
            End If

            If Not String.IsNullOrEmpty(Suivant) Then
                Return RedirectToAction("Create", "AccesIllegitime", New With {.id = trt.Id})
            End If

            ' Reached when no known button value was posted; it behaves like Suivant.
            Return RedirectToAction("Create", "AccesIllegitime", New With {.id = idTraitement})

        Catch ex As Exception

            ' idTraitement is out of scope inside the catch, so the route value is logged
            ' directly.
            log.Error("Erreur lors de la Création des mesures contre les risques pour le traitement :" & RouteData.Values("id"), ex)

            ViewBag.Mesure = context.Mesure.OrderByDescending(Function(x) x.Type).ThenBy(Function(x) x.Titre).ToList
            Return View()

        End Try

    End Function

    ''' <summary>
    ''' Deletes an attached file, then always redirects back to the measures Edit page. Any error,
    ''' including a document that cannot be found or is not allowed, is only logged.
    ''' </summary>
    Function DeleteDoc(ByVal id As Long, ByVal idTrt As Long) As ActionResult

        Try

            Dim util As Utilisateur = Session("Utilisateur")
            ' Access rule: the document must belong to a Traitement of the user's service, unless
            ' the user has IdRole 3, who may delete any document. When nothing matches, doc is
            ' Nothing, the next line throws, and nothing is removed.
            Dim doc As Fichier = context.Fichier.FirstOrDefault(Function(x) x.Id = id AndAlso (x.Traitement.IdService = util.IdService OrElse util.IdRole = 3))
            ' The physical file is removed before the database row. If the file deletion throws,
            ' the row is kept.
            IO.File.Delete(Server.MapPath(doc.Path))
            context.Fichier.Remove(doc)
            context.SaveChanges()

        Catch ex As Exception
            log.Fatal("Erreur lors de la suppression du document :" & id & " | Pour le traitement :" & idTrt, ex)
        End Try

        ViewBag.Mesure = context.Mesure.OrderByDescending(Function(x) x.Type).ThenBy(Function(x) x.Titre).ToList
        Return RedirectToAction("Edit", "MesureTraitement", New With {.id = idTrt})

    End Function

    Function OpenPDF(file As String) As ActionResult
        ' Url.IsLocalUrl accepts only relative paths on this site. An absolute URL to another host
        ' gets a 400 response instead of a redirect.
        If Not Url.IsLocalUrl(file) Then
            Return New HttpStatusCodeResult(400)
        End If
        Return Redirect(file)
    End Function

    ''' <summary>
    ''' Returns the given virtual path or, if a file already exists there, the first free variant
    ''' with a " (n)" suffix. For example, with "~/Fichier/RH/a.pdf" and "a (1).pdf" both present,
    ''' it returns "~/Fichier/RH/a (2).pdf".
    ''' </summary>
    Private Function GetAlternatePath(path As String) As String

        ' FileInfo is used only to split the name and the extension. Existence is checked on the
        ' mapped path in the loop. The name is expected to contain a dot; otherwise LastIndexOf
        ' returns -1 and Substring throws.
        Dim oFile As FileInfo = New FileInfo(path)
        Dim extension As String = oFile.Extension
        Dim fileName As String = oFile.Name.Substring(0, oFile.Name.LastIndexOf("."))

        Dim loopPath As String = path
        Dim [loop] As Integer = 1

        While IO.File.Exists(Server.MapPath(loopPath))
            ' Each candidate is rebuilt from the original path and the counter, so suffixes never
            ' pile up, as in "a (1) (2).pdf".
            loopPath = path.Substring(0, path.LastIndexOf("/"c)) & "/" & fileName.Trim() & " (" & [loop] & ")" & extension
            [loop] += 1
        End While

        Return loopPath
    End Function

    ''' <summary>
    ''' Unlike Details, the model here is the whole list of measures, so the view can show every
    ''' existing row for editing.
    ''' </summary>
    Function Edit(ByVal id As Integer) As ActionResult
        Dim idTraitement As Long = RouteData.Values("id")

        log.Info(Session("Usr").ToString & " :" & "Navigation vers l'édition des mesures prises contre les risques pour le traitement :" & idTraitement)

        ViewBag.Mesure = context.Mesure.OrderByDescending(Function(x) x.Type).ThenBy(Function(x) x.Titre).ToList
        ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = idTraitement).ToList
        Return View(context.Traitement.FirstOrDefault(Function(x) x.Id = idTraitement).MesureTraitement.ToList())
    End Function

    <HttpPost()>
    Function Edit(
        ByVal oldId() As Long,
        ByVal oldTitreMsr() As String,
        ByVal oldDescrMesure() As String,
        ByVal oldCommMsr() As String,
        ByVal titreMsr() As String,
        ByVal descrMesure() As String,
        ByVal commMsr() As String,
        ByVal PrcpFond As String,
        ByVal AccIll As String,
        ByVal ModNonDesi As String,
        ByVal DispDonn As String,
        ByVal Precedent As String,
        ByVal Suivant As String,
        ByVal Sauvegarder As String,
        ByVal uploadFile As String,
        ByVal openPDF As String,
        ByVal file As HttpPostedFileBase,
        ByVal collection As FormCollection) As ActionResult

        ' Declared outside the Try so the catch can log the id and reload the measures.
        Dim idTraitement As Long

        Try
            idTraitement = RouteData.Values("id")

            log.Info(Session("Usr").ToString & " :" & "Edition des mesures prises contre les risques pour le traitement :" & idTraitement)

            Dim trt As Traitement = context.Traitement.FirstOrDefault(Function(x) x.Id = idTraitement)

            Dim oldMsr As MesureTraitement
            Dim lstMsrSelected As New List(Of MesureTraitement)
            Dim lstMsrNotSelected As New List(Of MesureTraitement)
            ' oldId holds the ids of the existing measures still present on the form. Every
            ' measure of the Traitement not listed is deleted.
            If oldId IsNot Nothing Then

                For Each id As Long In oldId
                    lstMsrSelected.Add(trt.MesureTraitement.FirstOrDefault(Function(x) x.Id = id))
                Next

                For Each m In trt.MesureTraitement
                    ' Contains compares references. This works because every measure here comes
                    ' from the same tracked collection of trt.
                    If Not lstMsrSelected.Contains(m) Then
                        lstMsrNotSelected.Add(m)
                    End If
                Next

                'suppresion des mesures de l'acces illegitime, modification ilicite et disparition des données

                If trt.AccesIllegitime IsNot Nothing AndAlso trt.AccesIllegitime.MesureTraitement IsNot Nothing Then
                    ' The links from the three risk sections to a dropped measure are removed
                    ' first. Without this, deleting the measure would leave those sections
                    ' pointing to it.
                    For Each msr In lstMsrNotSelected
                        If trt.AccesIllegitime.MesureTraitement.Contains(msr) Then
                            trt.AccesIllegitime.MesureTraitement.Remove(msr)
                            context.SaveChanges()
                        End If
                    Next
                End If
                If trt.ModificationNonDesiree IsNot Nothing AndAlso trt.ModificationNonDesiree.MesureTraitement IsNot Nothing Then
                    For Each msr In lstMsrNotSelected
                        If trt.ModificationNonDesiree.MesureTraitement.Contains(msr) Then
                            trt.ModificationNonDesiree.MesureTraitement.Remove(msr)
                            context.SaveChanges()
                        End If
                    Next
                End If
                If trt.DisparitionDonnee IsNot Nothing AndAlso trt.DisparitionDonnee.MesureTraitement IsNot Nothing Then
                    For Each msr In lstMsrNotSelected
                        If trt.DisparitionDonnee.MesureTraitement.Contains(msr) Then
                            trt.DisparitionDonnee.MesureTraitement.Remove(msr)
                            context.SaveChanges()
                        End If
                    Next
                End If
                ' Iterates over the separate list, so removing items from trt.MesureTraitement
                ' does not disturb the loop.
                For Each msr In lstMsrNotSelected
                    context.MesureTraitement.Remove(msr)
                    context.SaveChanges()
                    trt.MesureTraitement.Remove(msr)
                    context.SaveChanges()
                Next
            End If

            ' No oldId means the form kept no existing measure. Every link in the three sections
            ' and every measure of the Traitement is removed.
            If oldId Is Nothing Then

                Dim lstMsr As List(Of MesureTraitement) = Nothing

                If trt.AccesIllegitime IsNot Nothing AndAlso trt.AccesIllegitime.MesureTraitement IsNot Nothing Then
                    ' ToList takes a snapshot, because the loop removes items from the collection
                    ' it would otherwise be enumerating.
                    lstMsr = trt.AccesIllegitime.MesureTraitement.ToList
                    For Each msr In lstMsr
                        If trt.AccesIllegitime.MesureTraitement.Contains(msr) Then
                            trt.AccesIllegitime.MesureTraitement.Remove(msr)
                            context.SaveChanges()
                        End If
                    Next
                End If
                If trt.ModificationNonDesiree IsNot Nothing AndAlso trt.ModificationNonDesiree.MesureTraitement IsNot Nothing Then
                    lstMsr = trt.ModificationNonDesiree.MesureTraitement.ToList
                    For Each msr In lstMsr
                        If trt.ModificationNonDesiree.MesureTraitement.Contains(msr) Then
                            trt.ModificationNonDesiree.MesureTraitement.Remove(msr)
                            context.SaveChanges()
                        End If
                    Next
                End If
                If trt.DisparitionDonnee IsNot Nothing AndAlso trt.DisparitionDonnee.MesureTraitement IsNot Nothing Then
                    lstMsr = trt.DisparitionDonnee.MesureTraitement.ToList
                    For Each msr In lstMsr
                        If trt.DisparitionDonnee.MesureTraitement.Contains(msr) Then
                            trt.DisparitionDonnee.MesureTraitement.Remove(msr)
                            context.SaveChanges()
                        End If
                    Next
                End If
                lstMsr = trt.MesureTraitement.ToList
                For Each msr In lstMsr
                    context.MesureTraitement.Remove(msr)
                    context.SaveChanges()
                    trt.MesureTraitement.Remove(msr)
                    context.SaveChanges()
                Next
            End If

            ' New rows are added exactly as in Create, one SaveChanges per row.
            If titreMsr IsNot Nothing Then

                For i As Integer = 0 To titreMsr.Count - 1
                    trt.MesureTraitement.Add(New MesureTraitement With {.IdTraitement = idTraitement, .Titre = titreMsr(i), .Explication = descrMesure(i), .Commentaire = commMsr(i)})

                    context.SaveChanges()
                Next

            End If

            ' Updates the kept measures from the parallel old* arrays. Position i in oldId matches
            ' position i in oldTitreMsr, oldDescrMesure and oldCommMsr.
            If oldId IsNot Nothing Then

                oldMsr = Nothing

                For i As Integer = 0 To oldId.Count - 1

                    Dim currentId As Long = oldId(i)

                    ' Looked up by id in the whole context, not only within trt.MesureTraitement.
                    ' The id must exist, or setting Titre throws.
                    oldMsr = context.MesureTraitement.FirstOrDefault(Function(x) x.Id = currentId)

                    oldMsr.Titre = oldTitreMsr(i)
                    oldMsr.Explication = oldDescrMesure(i)
                    oldMsr.Commentaire = oldCommMsr(i)
                    context.SaveChanges()

                Next

            End If

            ' Same upload sequence as in Create. It returns before the minimum-one-measure check
            ' below.
            If Not String.IsNullOrEmpty(uploadFile) Then

                Dim filePath As String
                Dim fileName As String

                If (file IsNot Nothing) AndAlso Fichier.EstAutorise(file.FileName) Then

                    fileName = Path.GetFileName(file.FileName)
                    filePath = Path.Combine(Server.MapPath("~/Fichier"), fileName)

                    If (Directory.Exists(Server.MapPath("~/Fichier/" & trt.Service.Libelle)) = False) Then
                        Directory.CreateDirectory(Server.MapPath("~/Fichier/" & trt.Service.Libelle))
                    End If

                    filePath = GetAlternatePath("~/Fichier/" & trt.Service.Libelle & "/" & fileName)

                    fileName = filePath.Substring(filePath.LastIndexOf("/") + 1)

                    file.SaveAs(Server.MapPath(filePath))

                    trt.Fichier.Add(New Fichier With {.IdTraitement = trt.Id, .Path = filePath, .Nom = fileName})

                    context.SaveChanges()

                    Session("uploadSuccess") = "Fichier uploadé avec succès"

                End If
                ViewBag.Mesure = context.Mesure.OrderByDescending(Function(x) x.Type).ThenBy(Function(x) x.Titre).ToList
                Return RedirectToAction("Edit", "MesureTraitement", New With {.id = trt.Id})

            End If

            ' At least one measure must remain after the deletions and additions. Otherwise the
            ' Edit view is shown again with an alert; the changes already saved stay saved.
            If trt.MesureTraitement.Count = 0 Then
                context.SaveChanges()
                ViewBag.Mesure = context.Mesure.OrderByDescending(Function(x) x.Type).ThenBy(Function(x) x.Titre).ToList
                ViewBag.Alert = "Veuillez définir au minimum une mesure"
                Return View(context.MesureTraitement.Where(Function(x) x.IdTraitement = idTraitement).ToList())
            End If

            ' Save stays on the Edit view with the full list, matching the model type of the GET
            ' Edit.
            If Not String.IsNullOrEmpty(Sauvegarder) Then
                ViewBag.Mesure = context.Mesure.OrderByDescending(Function(x) x.Type).ThenBy(Function(x) x.Titre).ToList
                Dim list As List(Of MesureTraitement) = context.Traitement.FirstOrDefault(Function(x) x.Id = idTraitement).MesureTraitement.ToList()

                Session("TrtNom") = context.Traitement.FirstOrDefault(Function(x) x.Id = idTraitement).Nom
                ViewBag.MsrChoix = list

                Return View(list)
            End If

            ' Step buttons open the Edit page of each risk section. Suivant and the fallback both
            ' lead to AccesIllegitime, the next step.
            If Not String.IsNullOrEmpty(AccIll) Then
                Return RedirectToAction("Edit", "AccesIllegitime", New With {.id = idTraitement})
            End If

            If Not String.IsNullOrEmpty(ModNonDesi) Then
                Return RedirectToAction("Edit", "ModificationNonDesiree", New With {.id = idTraitement})
            End If

            If Not String.IsNullOrEmpty(DispDonn) Then
                Return RedirectToAction("Edit", "DisparitionDonnee", New With {.id = idTraitement})
            End If

            If Not String.IsNullOrEmpty(PrcpFond) Then
                Return RedirectToAction("Edit", "Traitement", New With {.id = idTraitement})
            End If

            If Not String.IsNullOrEmpty(Precedent) Then
                Return RedirectToAction("Edit", "Traitement", New With {.id = idTraitement})
            End If

            If Not String.IsNullOrEmpty(Suivant) Then
                Return RedirectToAction("Edit", "AccesIllegitime", New With {.id = idTraitement})
            End If

            Return RedirectToAction("Edit", "AccesIllegitime", New With {.id = idTraitement})

        Catch ex As Exception

            ' Logs and redisplays the Edit view with whatever measures are in the database at that
            ' point. Changes saved before the error are kept.
            log.Error("Erreur lors de la mise à jours des mesres prises contre les risques pour le traitement :" & idTraitement & Environment.NewLine, ex)

            ViewBag.Mesure = context.Mesure.OrderByDescending(Function(x) x.Type).ThenBy(Function(x) x.Titre).ToList
            Return View(context.MesureTraitement.Where(Function(x) x.IdTraitement = idTraitement).ToList())
        End Try

    End Function

    ' GET: Mesure/Delete/5
    Function Delete(ByVal id As Integer) As ActionResult
        Return View()
    End Function

    ' POST: Mesure/Delete/5
    <HttpPost()>
    Function Delete(ByVal id As Integer, ByVal collection As FormCollection) As ActionResult

        Try
            Return RedirectToAction("Index")
        Catch
            Return View()
        End Try

    End Function

End Class
End Namespace
