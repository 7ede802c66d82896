Imports System.IO
Imports System.Web
Imports System.Web.Mvc

Namespace Controllers
    Public Class ModificationNonDesireeController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' Controller instances are created per request by MVC, so this context is per request too.
        ''' Every action below reads and saves through this one change tracker, and entities loaded
        ''' in an action belong to that request only.
        ''' </summary>
        Private context As RegistreTraitementContext = New RegistreTraitementContext
        ''' <summary>
        ''' Used by Test to mail the treatment's encoding agent after a send-back, modification or
        ''' validation decision.
        ''' </summary>
        Private email As Notification = New Notification
        ''' <summary>
        ''' Shared by all instances and named after this class, so every entry written by the
        ''' actions below carries the controller's type name.
        ''' </summary>
        Public Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

        '
        ' GET: /ModificationNonDesiree/Details/1
        Function Details(id As Integer) As ActionResult
            ' The session value "Usr" is only read here for the log line; the user object used for
            ' roles and services elsewhere is the separate session key "Utilisateur".
            log.Info(Session("Usr").ToString & " :Navigation vers la page de détail pour les risques contre les modifications non désiées de données. traitement :" & id)

            'Lecture de la mesure courante puis redirection sur la bonne page en fonction
            'Lecture des mesures possibles par type de risque
            ViewBag.MesureTraitement = (From x In context.MesureTraitement.Where(Function(x) x.IdTraitement = id)).OrderBy(Function(x) x.Titre).ToList
            ViewBag.SourceMenace = (From x In context.SourceMenace).OrderBy(Function(x) x.Libelle).ToList
            ViewBag.SourceRisque = (From x In context.SourceRisque).OrderBy(Function(x) x.Libelle).ToList
            ' Likelihood and severity are sorted by Id rather than by label, so the view lists
            ' them in key order.
            ViewBag.Vraisemblance = (From x In context.Vraisemblance).OrderBy(Function(x) x.Id).ToList
            ViewBag.Gravite = (From x In context.Gravite).OrderBy(Function(x) x.Id).ToList
            ' Files already attached to the treatment, shown in the upload section of the page.
            ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = id).ToList
            Dim trt As Traitement = context.Traitement.FirstOrDefault(Function(x) x.Id = id)

            ' The model is the analysis currently linked to the treatment, which is Nothing until
            ' a Create post has saved one.
            Return View(trt.ModificationNonDesiree)
        End Function

        ' POST: /ModificationNonDesiree/Test/
        <HttpPost>
        Function Test(id As Long, PrcpFond As String, Msrprevue As String, AccIll As String, ModNonDesi As String, DispDonn As String, Precedent As String, Suivant As String, retourAcc As String, Amodif As String, Valide As String, retourModif As String) As ActionResult
            ' Each submit button posts its own named field, and normally only the clicked one
            ' arrives non-empty. The checks below run in a fixed order and the first non-empty
            ' field decides the outcome, with workflow actions handled before navigation.
            Dim trt As Traitement = context.Traitement.FirstOrDefault(Function(x) x.Id = id)
            ' Returning to the list leaves the treatment untouched and saves nothing.
            If Not String.IsNullOrEmpty(retourAcc) Then
                Return RedirectToAction("Index", "Traitement")
            End If
            'Sur Retour du DPD occultant le traitement
            If Not String.IsNullOrEmpty(retourModif) Then
                ' A send-back withdraws validation and flags the treatment for rework whatever the
                ' current user's role.
                trt.IsValid = False
                trt.ToModify = True
                ' The recipient is the first user whose DisplayName equals the treatment's
                ' AgentEncodeur, so the encoder is matched by display name rather than by key.
                email.sendMail(Session("Utilisateur").LogonName.ToString(), context.Utilisateur.FirstOrDefault(Function(x) x.DisplayName = trt.AgentEncodeur).LogonName.ToString(), trt.Nom.ToString(), "Modification")
                ' SaveChanges runs after the mail, so an exception from sendMail leaves the flag
                ' changes unsaved.
                context.SaveChanges()
                Return RedirectToAction("Index", "Traitement")
            End If

            If Not String.IsNullOrEmpty(Amodif) Then
                ' Role 2 ends the contact check and role 3 ends the DPD check. Any other role
                ' changes no control flag but still mails and sets ToModify.
                Select Case CType(Session("Utilisateur"), Utilisateur).Role.Id
                    Case 2
                        trt.ToControlContact = False
                    Case 3
                        trt.ToControlDPD = False
                End Select
                email.sendMail(Session("Utilisateur").LogonName.ToString(), context.Utilisateur.FirstOrDefault(Function(x) x.DisplayName = trt.AgentEncodeur).LogonName.ToString(), trt.Nom.ToString(), "Modification")
                trt.ToModify = True
                context.SaveChanges()
                Return RedirectToAction("Index", "Traitement")
            End If

            If Not String.IsNullOrEmpty(Valide) Then
                ' Validation takes two steps. When role 2 validates, ToControlContact becomes
                ' False and ToControlDPD becomes True; when role 3 then validates, ToControlDPD
                ' becomes False and IsValid becomes True. Other roles change nothing here but
                ' still trigger the mail and the save.
                Select Case CType(Session("Utilisateur"), Utilisateur).Role.Id
                    Case 2                         'Si Chef d'équipe
                        trt.ToControlContact = False

                        trt.ToControlDPD = True
                    Case 3                           'si DPD
                        trt.ToControlDPD = False
                        trt.IsValid = True
                End Select
                email.sendMail(Session("Utilisateur").LogonName.ToString(), context.Utilisateur.FirstOrDefault(Function(x) x.DisplayName = trt.AgentEncodeur).LogonName.ToString(), trt.Nom.ToString(), "Validation")
                context.SaveChanges()
                Return RedirectToAction("Index", "Traitement")
            End If

            ' This point is reached only for navigation buttons. The treatment and its name are
            ' kept in session for the pages the user is redirected to next.
            Session("TrtNom") = trt.Nom
            Session("Trt") = trt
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

            ' Precedent leads back to the illegitimate-access step and Suivant leads on to the
            ' data-loss step, the same targets as AccIll and DispDonn.
            If Not String.IsNullOrEmpty(Precedent) Then
                Return RedirectToAction("Details", "AccesIllegitime", New With {.id = id})
            End If

            If Not String.IsNullOrEmpty(Suivant) Then
                Return RedirectToAction("Details", "DisparitionDonnee", New With {.id = id})
            End If
            If Not String.IsNullOrEmpty(PrcpFond) Then
                Return RedirectToAction("Details", "Traitement", New With {.id = id})
            End If

            ' Used when no recognised field was posted.
            Return RedirectToAction("Details", "DisparitionDonnee", New With {.id = id})
        End Function

        '
        ' GET: /ModificationNonDesiree/Create/id
        Function Create() As ActionResult
            ' The id comes from route data rather than a parameter, so the route must carry it.
            ' The same lists as in Details are loaded, but no model is passed, which gives an
            ' empty form.
            Dim idTrt As Long = CType(RouteData.Values("id"), Long)
            log.Info(Session("Usr").ToString & " :Navigation vers la page de la création des mesures contre les risques de modifications non désirées des données, pour le traitement :" & idTrt)

            ViewBag.MesureTraitement = (From x In context.MesureTraitement.Where(Function(x) x.IdTraitement = idTrt)).OrderBy(Function(x) x.Titre).ToList
            ViewBag.SourceMenace = (From x In context.SourceMenace).OrderBy(Function(x) x.Libelle).ToList
            ViewBag.SourceRisque = (From x In context.SourceRisque).OrderBy(Function(x) x.Libelle).ToList
            ViewBag.Vraisemblance = (From x In context.Vraisemblance).OrderBy(Function(x) x.Id).ToList
            ViewBag.Gravite = (From x In context.Gravite).OrderBy(Function(x) x.Id).ToList
            ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = idTrt).ToList
            Return View()
        End Function

        ' POST: /ModificationNonDesiree/Create/id
        ' Enregister la création de mesures par rapport aux risques de modifications non désirées des données
        <HttpPost>
        Function Create(ByVal srcMenace As Long(), ByVal srcRisque As Long(), ByVal msrRisque As Long(), ByVal idGravite As Long, ByVal idVraisemblance As Long, ByVal PrcpFond As String, ByVal MsrPrevue As String, ByVal AccIll As String, ByVal ModNonDesi As String, ByVal DispDonn As String, ByVal Precedent As String, ByVal Suivant As String, ByVal Sauvegarder As String, ByVal uploadFile As String, ByVal openPDF As String, ByVal file As HttpPostedFileBase, ByVal collection As FormCollection) As ActionResult
            ' Declared outside the Try so the catch can log it and reload the lists; it stays 0 if
            ' reading the route value failed.
            Dim idTrt As Long
            Try
                idTrt = CType(RouteData.Values("id"), Long)
                log.Info(Session("Usr").ToString & " :Création des mesures contre les risques de modification non désirées des données pour le traitement :" & idTrt)

                Dim trt As Traitement = context.Traitement.FirstOrDefault(Function(x) x.Id = idTrt)
                ' A new analysis is always built and saved before any button is examined, so every
                ' button on this form, upload and navigation included, records the posted
                ' selections first.
                Dim modif As ModificationNonDesiree = New ModificationNonDesiree

                ' Severity and likelihood ids are stored exactly as posted.
                modif.IdGravite = idGravite
                modif.IdVraisemblance = idVraisemblance

                'lecture des sources de menace existantes présentes dans le formulaire
                If srcMenace IsNot Nothing Then
                    ' Each posted id is resolved to an entity tracked by this context, so Entity
                    ' Framework links existing reference rows instead of inserting copies.
                    For Each id As Long In srcMenace
                        modif.SourceMenace.Add(context.SourceMenace.FirstOrDefault(Function(x) x.Id = id))
                    Next
                End If
                'lectures des sources de risque existantes présentes dans le formulaire
                If srcRisque IsNot Nothing Then
                    For Each id As Long In srcRisque
                        modif.SourceRisque.Add(context.SourceRisque.FirstOrDefault(Function(x) x.Id = id))
                    Next
                End If
                'lecture des mesures existantes présentes dans le formulaire
                If msrRisque IsNot Nothing Then
                    For Each id As Long In msrRisque
                        modif.MesureTraitement.Add(context.MesureTraitement.FirstOrDefault(Function(x) x.Id = id))
                    Next
                End If

                ' Assigning the analysis and saving inserts it together with its link rows in a
                ' single SaveChanges.
                trt.ModificationNonDesiree = modif
                context.SaveChanges()

                'Si on clique upload
                If Not String.IsNullOrEmpty(uploadFile) Then
                    ' The upload only proceeds when a file is present and Fichier.EstAutorise
                    ' accepts its name. Otherwise the redirect below still happens, with nothing
                    ' stored and no success message.
                    If file IsNot Nothing AndAlso Fichier.EstAutorise(file.FileName) Then
                        Dim filename As String = Path.GetFileName(file.FileName)
                        Dim fullPath As String = Path.Combine(Server.MapPath("~/Fichier"), filename)
                        ' Each treatment's service gets its own subfolder under ~/Fichier, created
                        ' on first use.
                        If (Not System.IO.Directory.Exists(Server.MapPath("~/Fichier/" & trt.Service.Libelle))) Then
                            System.IO.Directory.CreateDirectory(Server.MapPath("~/Fichier/" & trt.Service.Libelle))
                        End If
                        ' GetAlternatePath picks a free virtual path inside the service folder,
                        ' and the name stored is the part after its last slash. A renamed copy
                        ' such as "note (1).pdf" is therefore recorded under that new name.
                        fullPath = GetAlternatePath("~/Fichier/" & trt.Service.Libelle & "/" & filename)
                        filename = fullPath.Substring(fullPath.LastIndexOf("/") + 1)
                        ' The virtual path is mapped to a physical one only for saving. The
                        ' Fichier row keeps the virtual path, which DeleteDoc later maps back.
                        file.SaveAs(Server.MapPath(fullPath))
                        trt.Fichier.Add(New Fichier With {.IdTraitement = trt.Id, .Path = fullPath, .Nom = filename})
                        context.SaveChanges()
                        Session("uploadSuccess") = "Fichier uploadé avec succès"
                    End If
                    ' After an upload the user moves to Edit, because the analysis now exists and
                    ' further saves must replace it rather than create a second one.
                    Return RedirectToAction("Edit", "ModificationNonDesiree", New With {.id = trt.Id})
                End If

                'Si on clique sauvegarder
                If Not String.IsNullOrEmpty(Sauvegarder) Then
                    ' Sauvegarder stays on the page and re-renders it with the saved analysis. The
                    ' lists are reloaded because ViewBag does not survive between requests.
                    ViewBag.MesureTraitement = (From x In context.MesureTraitement.Where(Function(x) x.IdTraitement = idTrt)).OrderBy(Function(x) x.Titre).ToList
                    ViewBag.SourceMenace = (From x In context.SourceMenace).OrderBy(Function(x) x.Libelle).ToList
                    ViewBag.SourceRisque = (From x In context.SourceRisque).OrderBy(Function(x) x.Libelle).ToList
                    ViewBag.Vraisemblance = (From x In context.Vraisemblance).OrderBy(Function(x) x.Id).ToList
                    ViewBag.Gravite = (From x In context.Gravite).OrderBy(Function(x) x.Id).ToList
                    ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = idTrt).ToList
                    Return View(trt.ModificationNonDesiree)
                End If

                'Clique sur "Précédent"
                If Not String.IsNullOrEmpty(PrcpFond) Then                         'bouton Précedent
                    ' PrcpFond leads back to the treatment's own Edit page.
                    Return RedirectToAction("Edit", "Traitement", New With {.id = trt.Id})
                End If

                'Clique sur "Mesure prévue"
                If Not String.IsNullOrEmpty(MsrPrevue) Then
                    Return RedirectToAction("Edit", "MesureTraitement", New With {.id = trt.Id})
                End If

                'Clique sur "Accès illégitme"
                If Not String.IsNullOrEmpty(AccIll) Then
                    Return RedirectToAction("Edit", "AccesIllegitime", New With {.id = trt.Id})
                End If

                'Clique sur "Modifications non désirée"
                If Not String.IsNullOrEmpty(ModNonDesi) Then
                    Return RedirectToAction("Edit", "ModificationNonDesiree", New With {.id = trt.Id})
                End If

                'Clique sur "Disparittion de données"
                If Not String.IsNullOrEmpty(DispDonn) Then
                    ' Forward navigation from Create goes to the next step's Create page, whereas
                    ' the Edit post below targets the next step's Edit page.
                    Return RedirectToAction("Create", "DisparitionDonnee", New With {.id = trt.Id})
                End If
                'Clique sur précédent
                If Not String.IsNullOrEmpty(Precedent) Then
                    Return RedirectToAction("Edit", "AccesIllegitime", New With {.id = trt.Id})
                End If

                'Clique sur suivant
                If Not String.IsNullOrEmpty(Suivant) Then
                    Return RedirectToAction("Create", "DisparitionDonnee", New With {.id = trt.Id})
                End If

                'bouton suivant - par défaut
                Return RedirectToAction("Create", "DisparitionDonnee", New With {.id = trt.Id})

            Catch ex As Exception
                ' Any exception is logged and the empty creation form is shown again with its
                ' lists. Whatever an earlier SaveChanges in this request already wrote stays in
                ' the database.
                log.Fatal("Erreur lors de la création des mesures contre les risques de modification non désirées des données, pour le traitement :" & idTrt, ex)

                ViewBag.MesureTraitement = (From x In context.MesureTraitement.Where(Function(x) x.IdTraitement = idTrt)).OrderBy(Function(x) x.Titre).ToList
                ViewBag.SourceMenace = (From x In context.SourceMenace).OrderBy(Function(x) x.Libelle).ToList
                ViewBag.SourceRisque = (From x In context.SourceRisque).OrderBy(Function(x) x.Libelle).ToList
                ViewBag.Vraisemblance = (From x In context.Vraisemblance).OrderBy(Function(x) x.Id).ToList
                ViewBag.Gravite = (From x In context.Gravite).OrderBy(Function(x) x.Id).ToList
                ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = idTrt).ToList

                Return View()
            End Try

        End Function

        '
        ' Get: /ModificationNonDesiree/Edit/Id
        Function Edit(id As Integer) As ActionResult
            ' Works like Details but renders the Edit view, which posts to the Edit action below.
            log.Info(Session("Usr").ToString & " :Navigation vers la page d'édition des mesures contre les risques de modification non désirées des données, pour le traitement :" & id)

            'Lecture de la mesure courante puis redirection sur la bonne page en fonction
            ViewBag.MesureTraitement = (From x In context.MesureTraitement.Where(Function(x) x.IdTraitement = id)).OrderBy(Function(x) x.Titre).ToList
            ViewBag.SourceMenace = (From x In context.SourceMenace).OrderBy(Function(x) x.Libelle).ToList
            ViewBag.SourceRisque = (From x In context.SourceRisque).OrderBy(Function(x) x.Libelle).ToList
            ViewBag.Vraisemblance = (From x In context.Vraisemblance).OrderBy(Function(x) x.Id).ToList
            ViewBag.Gravite = (From x In context.Gravite).OrderBy(Function(x) x.Id).ToList
            ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = id).ToList
            ' The lookup uses the bound id; the Edit post reads the same value from the route.
            Dim trt As Traitement = context.Traitement.FirstOrDefault(Function(x) x.Id = id)

            ' The view receives Nothing if no analysis has been linked yet.
            Return View(trt.ModificationNonDesiree)
        End Function

        ' POST: /ModificationNonDesiree/Edit/5
        ' Enregistrer l'édition des mesures contre les risques de modifications non désirées des données
        <HttpPost>
        Function Edit(id As Integer, srcMenace As Long(), srcRisque As Long(), msrRisque As Long(), ByVal idGravite As Long, ByVal idVraisemblance As Long, ByVal PrcpFond As String, ByVal MsrPrevue As String, ByVal AccIll As String, ByVal ModNonDesi As String, ByVal DispDonn As String, ByVal Suivant As String, ByVal Sauvegarder As String, ByVal Precedent As String, uploadFile As String, ByVal openPDF As String, ByVal file As HttpPostedFileBase, collection As FormCollection) As ActionResult
            ' This outer Try handles failures that happen before the inner handler exists, such as
            ' BeginTransaction itself, and returns the bare view without lists.
            Try
                Dim idTrt As Long
                Dim transaction = context.Database.BeginTransaction() ' l'ancienne analyse n'est effacée qu'avec l'enregistrement de la nouvelle
                Try
                    ' The route value is read again although id is bound; both come from the same
                    ' route segment.
                    idTrt = CType(RouteData.Values("id"), Long)
                    log.Info(Session("Usr").ToString & " :Edition des mesures contre les risques de modification non désirées des données, pour le traitement :" & idTrt)

                    Dim trt As Traitement = context.Traitement.FirstOrDefault(Function(x) x.Id = idTrt)
                    'Supprimer l'anciene analyse
                    If trt.ModificationNonDesiree IsNot Nothing Then
                        If trt.ModificationNonDesiree.SourceMenace IsNot Nothing Then
                            trt.ModificationNonDesiree.SourceMenace.Clear()
                        End If
                        If trt.ModificationNonDesiree.SourceRisque IsNot Nothing Then
                            trt.ModificationNonDesiree.SourceRisque.Clear()
                        End If
                        If trt.ModificationNonDesiree.MesureTraitement IsNot Nothing Then
                            trt.ModificationNonDesiree.MesureTraitement.Clear()
                        End If

                        context.ModificationNonDesiree.Remove(trt.ModificationNonDesiree)
                        trt.IdModNonDesiree = Nothing
                        ' This save runs inside the open transaction, so the deletion is not final
                        ' until Commit.
                        context.SaveChanges()
                    End If

                    'insérer les nouvelles donnees
                    Dim modif As ModificationNonDesiree = New ModificationNonDesiree
                    ' The replacement analysis is built from scratch exactly as in Create,
                    ' whatever the previous one contained.
                    modif.IdGravite = idGravite
                    modif.IdVraisemblance = idVraisemblance

                    'lecture des sources de menace existantes présentes dans le formulaire
                    If srcMenace IsNot Nothing Then
                        ' Each id is resolved through the context, as in Create, so existing
                        ' reference rows are linked rather than duplicated.
                        For Each idMenace As Long In srcMenace
                            modif.SourceMenace.Add(context.SourceMenace.FirstOrDefault(Function(x) x.Id = idMenace))
                        Next
                    End If
                    'lectures des sources de risque existantes présentes dans le formulaire
                    If srcRisque IsNot Nothing Then
                        For Each idRisque As Long In srcRisque
                            modif.SourceRisque.Add(context.SourceRisque.FirstOrDefault(Function(x) x.Id = idRisque))
                        Next
                    End If
                    'lecture des mesures existantes présentes dans le formulaire
                    If msrRisque IsNot Nothing Then
                        For Each idMesure As Long In msrRisque
                            modif.MesureTraitement.Add(context.MesureTraitement.FirstOrDefault(Function(x) x.Id = idMesure))
                        Next
                    End If

                    ' The replacement is saved inside the same transaction. If anything from the
                    ' removal onward throws, the catch disposes the uncommitted transaction, which
                    ' rolls it back, and the old analysis remains.
                    trt.ModificationNonDesiree = modif
                    context.SaveChanges()
                    ' The commit comes before the upload and navigation branches, so file work and
                    ' its own SaveChanges happen outside the transaction.
                    transaction.Commit()
                    transaction.Dispose()

                    'Si on clique upload
                    If Not String.IsNullOrEmpty(uploadFile) Then
                        If file IsNot Nothing AndAlso Fichier.EstAutorise(file.FileName) Then
                            Dim filename As String = Path.GetFileName(file.FileName)
                            Dim fullPath As String = Path.Combine(Server.MapPath("~/Fichier"), filename)
                            If (Not System.IO.Directory.Exists(Server.MapPath("~/Fichier/" & trt.Service.Libelle))) Then
                                System.IO.Directory.CreateDirectory(Server.MapPath("~/Fichier/" & trt.Service.Libelle))
                            End If
                            fullPath = GetAlternatePath("~/Fichier/" & trt.Service.Libelle & "/" & filename)
                            filename = fullPath.Substring(fullPath.LastIndexOf("/") + 1)
                            file.SaveAs(Server.MapPath(fullPath))
                            trt.Fichier.Add(New Fichier With {.IdTraitement = trt.Id, .Path = fullPath, .Nom = filename})
                            context.SaveChanges()
                            Session("uploadSuccess") = "Fichier uploadé avec succès"
                        End If
                        ' The result is the same as after an upload from Create: the user returns
                        ' to this Edit page.
                        Return RedirectToAction("Edit", "ModificationNonDesiree", New With {.id = trt.Id})
                    End If

                    'Si on clique sauvegarder
                    If Not String.IsNullOrEmpty(Sauvegarder) Then
                        ' The lists are reloaded for the same re-render as in Create's Sauvegarder
                        ' branch.
                        ViewBag.MesureTraitement = (From x In context.MesureTraitement.Where(Function(x) x.IdTraitement = idTrt)).OrderBy(Function(x) x.Titre).ToList
                        ViewBag.SourceMenace = (From x In context.SourceMenace).OrderBy(Function(x) x.Libelle).ToList
                        ViewBag.SourceRisque = (From x In context.SourceRisque).OrderBy(Function(x) x.Libelle).ToList
                        ViewBag.Vraisemblance = (From x In context.Vraisemblance).OrderBy(Function(x) x.Id).ToList
                        ViewBag.Gravite = (From x In context.Gravite).OrderBy(Function(x) x.Id).ToList
                        ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = idTrt).ToList
                        Return View(trt.ModificationNonDesiree)
                    End If

                    'Clique sur "Précédent"
                    If Not String.IsNullOrEmpty(PrcpFond) Then                         'bouton Précedent
                        Return RedirectToAction("Edit", "Traitement", New With {.id = trt.Id})
                    End If

                    'Clique sur "Mesure prévue"
                    If Not String.IsNullOrEmpty(MsrPrevue) Then
                        Return RedirectToAction("Edit", "MesureTraitement", New With {.id = trt.Id})
                    End If

                    'Clique sur "Accès illégitme"
                    If Not String.IsNullOrEmpty(AccIll) Then
                        Return RedirectToAction("Edit", "AccesIllegitime", New With {.id = trt.Id})
                    End If

                    'Clique sur "Modifications non désirée"
                    If Not String.IsNullOrEmpty(ModNonDesi) Then
                        Return RedirectToAction("Edit", "ModificationNonDesiree", New With {.id = trt.Id})
                    End If

                    'Clique sur "Disparittion de données"
                    If Not String.IsNullOrEmpty(DispDonn) Then
                        ' From Edit, forward navigation targets the next step's Edit page.
                        Return RedirectToAction("Edit", "DisparitionDonnee", New With {.id = trt.Id})
                    End If
                    'Clique sur précédent
                    If Not String.IsNullOrEmpty(Precedent) Then
                        Return RedirectToAction("Edit", "AccesIllegitime", New With {.id = trt.Id})
                    End If

                    'Clique sur suivant
                    If Not String.IsNullOrEmpty(Suivant) Then
                        Return RedirectToAction("Edit", "DisparitionDonnee", New With {.id = trt.Id})
                    End If

                    'bouton suivant - par défaut
                    Return RedirectToAction("Edit", "DisparitionDonnee", New With {.id = trt.Id})

                Catch ex As Exception
                    ' Disposing without Commit rolls back the deletion and the insertion made
                    ' above.
                    transaction.Dispose()
                    ' The inner exception is appended because Entity Framework usually wraps the
                    ' database error inside its own exception.
                    log.Fatal("Erreur lors de l'édition des mesures contre les risques de modification non désirées des données, pour le traitement :" & idTrt & Environment.NewLine & "Inner exception :" & Environment.NewLine & If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), ex)

                    'Lecture de la mesure courante puis redirection sur la bonne page en fonction
                    ViewBag.MesureTraitement = (From x In context.MesureTraitement.Where(Function(x) x.IdTraitement = idTrt)).OrderBy(Function(x) x.Titre).ToList
                    ViewBag.SourceMenace = (From x In context.SourceMenace).OrderBy(Function(x) x.Libelle).ToList
                    ViewBag.SourceRisque = (From x In context.SourceRisque).OrderBy(Function(x) x.Libelle).ToList
                    ViewBag.Vraisemblance = (From x In context.Vraisemblance).OrderBy(Function(x) x.Id).ToList
                    ViewBag.Gravite = (From x In context.Gravite).OrderBy(Function(x) x.Id).ToList
                    ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = idTrt).ToList
                    ' The form is rendered without a model, so the user sees empty selections even
                    ' when an older analysis survived the rollback.
                    Return View()
                End Try
            Catch ex As Exception
                log.Fatal("Erreur lors de l'édition des mesures contre les risques de modification non désirées des données.", ex)
                Return View()
            End Try
        End Function

        ' GET: /ModificationNonDesiree/DeleteDoc
        ' Supprimer un document
        Function DeleteDoc(id As Long, idTrt As Long) As ActionResult
            Try
                ' The session user supplies both the service and the role used in the filter
                ' below.
                Dim util As Utilisateur = Session("Utilisateur")
                ' The query only finds a file whose treatment belongs to the user's service, or
                ' any file when the user's IdRole is 3. With no match, file is Nothing, the next
                ' line throws, and the catch only logs.
                Dim file As Fichier = context.Fichier.FirstOrDefault(Function(x) x.Id = id AndAlso (x.Traitement.IdService = util.IdService OrElse util.IdRole = 3))

                ' The physical file is removed before the row, so if the disk delete throws, the
                ' database row is kept.
                IO.File.Delete(Server.MapPath(file.Path))
                context.Fichier.Remove(file)
                context.SaveChanges()
            Catch ex As Exception
                log.Fatal("Erreur lors de la suppression du document :" & id & " | Pour le traitement :" & idTrt, ex)
            End Try
            ' The user always returns to the Edit page, whether the deletion succeeded or failed.
            Return RedirectToAction("Edit", "ModificationNonDesiree", New With {.id = idTrt})
        End Function

        Function OpenPDF(ByVal file As String) As ActionResult
            ' Only URLs that Url.IsLocalUrl accepts as local to the application are followed. An
            ' empty value or an absolute external address gets a 404.
            If String.IsNullOrEmpty(file) OrElse Not Url.IsLocalUrl(file) Then
                Return HttpNotFound()
            End If
            Return Redirect(file)
        End Function

        ''' <summary>
        ''' Returns path unchanged when no file exists there; otherwise it inserts " (n)" before the
        ''' extension, counting from 1. For example, if "~/Fichier/Ventes/plan.pdf" and "plan
        ''' (1).pdf" both exist, the result is "~/Fichier/Ventes/plan (2).pdf".
        ''' </summary>
        Private Function GetAlternatePath(path As String) As String
            Dim fi As FileInfo = New FileInfo(path)
            Dim fileExtension As String = fi.Extension
            ' The file name must contain a dot. Without one, LastIndexOf returns -1 and Substring
            ' throws, which the calling action's catch then handles.
            Dim fileNameWithoutExtension As String = fi.Name.Substring(0, fi.Name.LastIndexOf("."))
            Dim alternatePath As String = path
            Dim suffix As Integer = 1
            ' Existence is checked on the mapped physical path, while the loop keeps working with
            ' the virtual path.
            While IO.File.Exists(Server.MapPath(alternatePath))
                ' Each candidate is rebuilt from the original path, so suffixes never stack ("plan
                ' (1) (2)" cannot occur). Trim drops spaces before the extension, so "plan .pdf"
                ' becomes "plan (1).pdf".
                alternatePath = path.Substring(0, path.LastIndexOf("/"c)) & "/" & fileNameWithoutExtension.Trim() & " (" & suffix & ")" & fileExtension
                suffix += 1
            End While
            Return alternatePath
        End Function

    End Class
End Namespace
