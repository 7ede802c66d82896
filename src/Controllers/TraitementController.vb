Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Web
Imports System.Web.Mvc
Imports RGPD_MVC.Notification
Imports System.Data.Entity.Validation
Imports System.Data.Entity
Imports log4net

Namespace Controllers
''' <summary>
''' Serves the screens that list, show, create and edit Traitement records and changes their
''' validation flags. Every action reads the current user from Session("Utilisateur"), a Utilisateur
''' with Role, IdRole and IdService. Most actions also read the user's name from Session("Usr") for
''' logging. Both entries must be present before any action here runs.
''' </summary>
Public Class TraitementController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Every action reads, changes and saves through this single context, so entities loaded in an
    ''' action stay tracked until its SaveChanges.
    ''' </summary>
    Private context As New RegistreTraitementContext
    ''' <summary>
    ''' Separate context that is only read, to supply incidents to the Index page.
    ''' </summary>
    Private contextIncident As New IncidentContext
    Private email As New Notification()
    ''' <summary>
    ''' One logger shared by all instances, named after this controller type through reflection on
    ''' the declaring type.
    ''' </summary>
    Public Shared ReadOnly log As ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ' GET: Traitement
    Function IndexDesactive() As ActionResult
        ' Lists deactivated treatments. The rows are first narrowed by role, then filtered on
        ' IsActif in memory.
        log.Info(Session("Usr").ToString + " :" + "Navigation vers l'index des traitements désactivés.")
        Dim list As List(Of Traitement) = Nothing
        Dim util = DirectCast(Session("Utilisateur"), Utilisateur)
        ' The role label is lowercased before matching, so "DPD" and "dpd" both select the
        ' unfiltered branch. Agents and contacts are limited to their own service.
        Select Case util.Role.Libelle.ToLower
            Case "agent", "contact"
                list = context.Traitement.Where(Function(x) x.IdService = util.IdService).ToList
            Case "dpd"
                list = context.Traitement.ToList
        End Select
        ' The role query has already been materialised with ToList, so this IsActif = False filter
        ' runs in memory over every treatment of the service, or over all of them for the dpd.
        Return View(list.Where(Function(x) x.IsActif = False))
    End Function

    ' GET: Traitement
    Function Index() As ActionResult
        ' Shows the active treatments visible to the user's role. It also fills ViewBag with the
        ' incidents and with the service list used by the sort form that posts to the Index
        ' overload below.
        log.Info(Session("Usr").ToString + " :" + "Navigation vers l'index des traitements.")

        'filtrer les traitement par rapport au role (l'agent et le contact voient uniquement les traitement lies a leur service, le dpd tout)
        Dim list As List(Of Traitement) = Nothing
        Dim util = DirectCast(Session("Utilisateur"), Utilisateur)
        Select Case util.Role.Libelle.ToLower
            Case "agent", "contact"
                list = context.Traitement.Where(Function(x) x.IdService = util.IdService).ToList
                ' ViewBag.Incident is set only when the incident table has at least one row;
                ' otherwise the view receives nothing for it. Agents and contacts get only
                ' incidents whose IdAgent equals their own user Id.
                If contextIncident.Incident.Count > 0 Then
                    ViewBag.Incident = contextIncident.Incident.Where(Function(x) x.IdAgent = util.Id).ToList
                End If
            Case "dpd"
                list = context.Traitement.ToList
                If contextIncident.Incident.Count > 0 Then
                    ViewBag.Incident = contextIncident.Incident.ToList
                End If
        End Select

        'on recupere tout les service dans viewbag pour les utiliser dans la vue
        Dim listServ As List(Of Service) = context.Service.ToList 'recuperer tout les service
        ' Pseudo-service with Id -1 that the view offers as "Tout voir". The POST Index only
        ' filters on TriService when it is above 0, so choosing this entry means no service
        ' filter.
        Dim toutVoir As New Service With {
            .Id = -1,
            .Libelle = "Tout voir"}
        ' Inserted at index 0 so it comes before the real services, which keep the order returned
        ' by the database.
        listServ.Insert(0, toutVoir)
        ViewBag.Service = listServ

        ' return the filtered list
        Return View(list.Where(Function(x) x.IsActif).ToList)
    End Function

    ''' <summary>
    ''' Re-runs the Index role filter, keeps active rows, then narrows by service and by state text.
    ''' The service list is rebuilt with the same "Tout voir" entry so the re-rendered form stays
    ''' usable. The incident list is not reloaded here.
    ''' </summary>
    <HttpPost()>
    Function Index(TriEtat As String, TriService As Long?) As ActionResult
        log.Info(Session("Usr").ToString + " :" + "Demande de tri des traitements de la page index.")

        Dim list As List(Of Traitement) = Nothing
        Try
            Dim util = DirectCast(Session("Utilisateur"), Utilisateur)
            Dim listServ As List(Of Service) = context.Service.ToList 'recuperer tout les service
            Dim toutVoir As New Service With {
            .Id = -1,
            .Libelle = "Tout voir"
        }
            listServ.Insert(0, toutVoir)
            ViewBag.Service = listServ

            Dim role As String = util.Role.Libelle.ToLower
            If role = "agent" OrElse role = "contact" Then
                list = context.Traitement.Where(Function(x) x.IdService = util.IdService).ToList
            ElseIf role = "dpd" Then
                list = context.Traitement.ToList
            End If

            ' The active filter is applied before the sort filters, so no sort choice can bring
            ' back a deactivated treatment.
            list = list.Where(Function(x) x.IsActif = True).ToList

            ' TriService is nullable. When nothing was posted, the comparison yields Nothing,
            ' which If treats as False. The -1 sentinel also fails the test, so both cases keep
            ' every service.
            If TriService > 0 Then
                list = list.Where(Function(x) x.IdService = TriService).ToList
            End If

            'By Etat
            If Not String.IsNullOrEmpty(TriEtat) Then
                ' Matching is on the lowercased label. For example "Traitement à contrôler" keeps
                ' rows with ToControlContact = True. The first two cases return at once; the
                ' others fall through to the final Return, which gives the same result. Text that
                ' matches no case leaves the list unfiltered.
                Select Case TriEtat.ToLower
                    Case "tout voir"
                        Return View(list)
                    Case "traitement à modifier"
                        list = list.Where(Function(x) x.ToModify = True).ToList
                        Return View(list)
                    Case "traitement à contrôler"
                        list = list.Where(Function(x) x.ToControlContact = True).ToList
                    Case "en attente dpo"
                        list = list.Where(Function(x) x.ToControlDPD = True).ToList
                    Case "traitement valide"
                        list = list.Where(Function(x) x.IsValid = True).ToList
                End Select
            End If
        Catch ex As Exception
            ' Any failure is logged with its inner exception. Execution then continues to the
            ' final Return with whatever list held at that moment.
            log.Fatal("Erreur lors de la demande de tri/filtration de l'index des traitements." + Environment.NewLine + "Inner exception :" + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
        End Try
        Return View(list)
    End Function


    ''' <summary>
    ''' Read-only detail page. It loads every lookup table sorted by Libelle so the view can show
    ''' labels for the ids stored on the treatment.
    ''' </summary>
    Function Details(ByVal id As Integer) As ActionResult
        log.Info(Session("Usr").ToString + " :" + "Navigation vers le détails du traitement :" & id)

        ViewBag.donneePers = context.DonneeCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.donneeSens = context.DonneeCaractereSensible.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.supportDonnee = context.SupportDonnee.OrderBy(Function(x) x.Libelle).ToList

        ViewBag.personneConcernee = context.PersonneConcernee.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.conservationDonnee = context.DureeConservationDonnee.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.legitimationPersonnel = context.LegitimationCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.legitimationSensible = context.LegitimationCaractereSensible.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.finaliteDonnee = context.FinaliteDonnee.OrderBy(Function(x) x.Libelle).ToList

        ' The DPO name shown on the page is the DisplayName of the first user with IdRole 3.
        ViewBag.NomDPO = context.Utilisateur.Where(Function(x) x.IdRole = 3).FirstOrDefault.DisplayName

        ' The model is Nothing when no treatment has this id.
        Return View(context.Traitement.Where(Function(x) x.Id = id).FirstOrDefault)
    End Function

    ''' <summary>
    ''' Handles the buttons of the detail form. Each button posts a non-empty value under its own
    ''' name, and the order of the checks below decides which one wins. Remarks are saved first,
    ''' except on retourAcc, before the workflow buttons (retourModif, Amodif, Valide) and then the
    ''' navigation buttons are tested.
    ''' </summary>
    <HttpPost()>
    Function Test(id As Long, RemContact As String, RemDPD As String, PrcpFond As String, Msrprevue As String, AccIll As String, ModNonDesi As String, DispDonn As String, Suivant As String, retourAcc As String, Amodif As String, Valide As String, retourModif As String) As ActionResult
        'validation Modif
        If Not String.IsNullOrEmpty(retourAcc) Then
            ' Returning to the list leaves before anything is read or saved, so remarks typed on
            ' the page are discarded.
            Return RedirectToAction("Index", "Traitement")
        End If

        Dim trt As Traitement = context.Traitement.Where(Function(x) x.Id = id).FirstOrDefault
        ' A remark is written only when it changes. From no value, only a non-empty text counts.
        ' From an existing value, any difference counts, including a blank post. For example,
        ' stored "ok" with posted "" becomes "", while stored Nothing with posted "" stays
        ' Nothing.
        If trt.RemContact Is Nothing AndAlso Not String.IsNullOrEmpty(RemContact) Then
            trt.RemContact = RemContact
            context.SaveChanges()
        ElseIf trt.RemContact IsNot Nothing AndAlso Not trt.RemContact.Equals(RemContact) Then
            trt.RemContact = RemContact
            context.SaveChanges()
        End If

        ' Same change rule as RemContact, applied to the DPD remark, with its own immediate save.
        If trt.RemDPD Is Nothing AndAlso Not String.IsNullOrEmpty(RemDPD) Then
            trt.RemDPD = RemDPD
            context.SaveChanges()
        ElseIf trt.RemDPD IsNot Nothing AndAlso Not trt.RemDPD.Equals(RemDPD) Then
            trt.RemDPD = RemDPD
            context.SaveChanges()
        End If


        ' Sends the treatment back for modification whatever the user's role. It clears IsValid,
        ' sets ToModify and notifies the encoder before saving.
        If Not String.IsNullOrEmpty(retourModif) Then
            trt.IsValid = False
            trt.ToModify = True
            ' The recipient is found by matching the treatment's AgentEncodeur text against user
            ' DisplayName, then taking that user's LogonName. The sender is the current user's
            ' LogonName, read through late binding on the session object.
            email.sendMail(Session("Utilisateur").LogonName.ToString, context.Utilisateur.Where(Function(x) x.DisplayName = trt.AgentEncodeur).FirstOrDefault.LogonName.ToString,
                           trt.Nom.ToString, "Modification")
            context.SaveChanges()
            Return RedirectToAction("Index", "Traitement")
        End If

        ' Asks for modification and clears only the control flag that belongs to the acting role.
        ' Role id 2 clears ToControlContact, role id 3 clears ToControlDPD, and any other role
        ' changes no flag but still sends the mail and sets ToModify.
        If Not String.IsNullOrEmpty(Amodif) Then
            Dim util = DirectCast(Session("Utilisateur"), Utilisateur)
            Dim rolID = util.Role.Id
            If rolID <= 3 AndAlso rolID >= 2 Then
                Select Case rolID
                    Case 2
                        trt.ToControlContact = False
                    Case 3
                        trt.ToControlDPD = False
                End Select
            End If
            email.sendMail(Session("Utilisateur").LogonName.ToString, context.Utilisateur.Where(Function(x) x.DisplayName = trt.AgentEncodeur).FirstOrDefault.LogonName.ToString,
                           trt.Nom.ToString, "Modification")
            trt.ToModify = True
            context.SaveChanges()
            Return RedirectToAction("Index", "Traitement")
        End If

        ' Moves the treatment one step forward. When role 2 validates, ToControlContact becomes
        ' False and ToControlDPD True. When role 3 then validates, ToControlDPD becomes False and
        ' IsValid True. Other roles still trigger the "Validation" mail and a save.
        If Not String.IsNullOrEmpty(Valide) Then
            Dim util = DirectCast(Session("Utilisateur"), Utilisateur)
            Dim rolID = util.Role.Id
            If rolID <= 3 AndAlso rolID >= 2 Then
                Select Case rolID
                    Case 2
                        trt.ToControlContact = False
                        trt.ToControlDPD = True
                    Case 3
                        trt.ToControlDPD = False
                        trt.IsValid = True
                End Select
            End If
            email.sendMail(Session("Utilisateur").LogonName.ToString, context.Utilisateur.Where(Function(x) x.DisplayName = trt.AgentEncodeur).FirstOrDefault.LogonName.ToString,
                           trt.Nom.ToString, "Validation")
            context.SaveChanges()
            Return RedirectToAction("Index", "Traitement")
        End If
        ' The name and the tracked entity are kept in session before any of the navigation
        ' redirects below.
        Session("TrtNom") = trt.Nom
        Session("Trt") = trt

        ' Msrprevue and Suivant both lead to the MesureTraitement details, and PrcpFond reloads
        ' this controller's Details. Each of the redirects passes the same treatment id.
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

        If Not String.IsNullOrEmpty(PrcpFond) Then
            Return RedirectToAction("Details", "Traitement", New With {.id = id})
        End If

        If Not String.IsNullOrEmpty(Suivant) Then
            Return RedirectToAction("Details", "MesureTraitement", New With {.id = id})
        End If

        ' With no recognised button, the flow ends on the DisparitionDonnee details.
        Return RedirectToAction("Details", "DisparitionDonnee", New With {.id = id})
    End Function

    ' GET: Traitement/Create
    Function Create() As ActionResult
        ' Prepares an empty form. The model carries only a proposed name built from the user's
        ' service, and every lookup table is loaded for the selection lists.
        log.Info(Session("Usr").ToString + " :" + "Navigation vers la page de création d'un traitement.")
        Dim util = DirectCast(Session("Utilisateur"), Utilisateur)
        ' The name is the first three characters of the service label, a dash, the service's
        ' treatment count plus one, and a slash. A service "Finances" with 4 treatments gives
        ' "Fin-5/". Substring(0, 3) needs a label of at least three characters.
        Dim nom As String = util.Service.Libelle.Substring(0, 3) & "-" & (context.Traitement.Where(Function(x) x.IdService = util.IdService).ToList.Count + 1).ToString & "/"
        ViewBag.donneePers = context.DonneeCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.donneeSens = context.DonneeCaractereSensible.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.supportDonnee = context.SupportDonnee.OrderBy(Function(x) x.Libelle).ToList

        ViewBag.personneConcernee = context.PersonneConcernee.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.conservationDonnee = context.DureeConservationDonnee.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.legitimationPersonnel = context.LegitimationCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.legitimationSensible = context.LegitimationCaractereSensible.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.finaliteDonnee = context.FinaliteDonnee.OrderBy(Function(x) x.Libelle).ToList

        Return View(New Traitement With {.Nom = nom})
    End Function

    ' POST: Traitement/Create
    'Attention au over Posting - voir lien tel que vulnerabilité de rescence

    <HttpPost()>
    Function Create(Nom As String, DonneePers As Long(), donneeSens As Long(), SupportDonnee As Long(), PersonneConcernee As Long, DureeConservationDonnee As Long, LegitimationCaracterePersonnel As Long, LegitimationCaractereSensible As Long, FinaliteDonnee As Long, DonneeAJour As Boolean, PrincipeProportionnalite As String, GestionSousTraitance As String, RemContact As String, RemDPD As String, MsrPrevue As String, AccIll As String, ModNonDesi As String, DispDonn As String, Sauvegarder As String, uploadFile As String, openPDF As String, ByVal file As HttpPostedFileBase, ByVal collection As FormCollection) As ActionResult
        ' Builds and saves a new treatment from the posted fields. It may then store an uploaded
        ' PDF, re-render the saved entity, or continue to MesureTraitement. Entity validation
        ' failures and other exceptions are logged and returned to the view through ViewBag.Error.
        Try
            log.Info(Session("Usr").ToString + " :" + "Création d'un nouveau traitement :" + Nom)

            Dim Trt As New Traitement

            ' On binding errors the lookups are reloaded and the form is shown again. Only the
            ' posted Nom is kept; the other inputs are not returned.
            If Not ModelState.IsValid Then
                ViewBag.donneePers = context.DonneeCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.donneeSens = context.DonneeCaractereSensible.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.supportDonnee = context.SupportDonnee.OrderBy(Function(x) x.Libelle).ToList

                ViewBag.personneConcernee = context.PersonneConcernee.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.conservationDonnee = context.DureeConservationDonnee.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.legitimationPersonnel = context.LegitimationCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.legitimationSensible = context.LegitimationCaractereSensible.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.finaliteDonnee = context.FinaliteDonnee.OrderBy(Function(x) x.Libelle).ToList
                Return View(New Traitement With {.Nom = Nom})
            End If

            Dim util = DirectCast(Session("Utilisateur"), Utilisateur)
            ' Each multi-select array is Nothing when no option was chosen. Every id is looked up
            ' on its own and its entity is added to the new treatment's collection.
            If Not DonneePers Is Nothing Then
                For Each itm As Long In DonneePers
                    Trt.DonneeCaracterePersonnel.Add(context.DonneeCaracterePersonnel.Where(Function(x) x.Id = itm).FirstOrDefault)
                Next
            End If
            If Not donneeSens Is Nothing Then
                For Each itm As Long In donneeSens
                    Trt.DonneeCaractereSensible.Add(context.DonneeCaractereSensible.Where(Function(x) x.Id = itm).FirstOrDefault)
                Next
            End If
            If Not SupportDonnee Is Nothing Then
                For Each itm As Long In SupportDonnee
                    Trt.SupportDonnee.Add(context.SupportDonnee.Where(Function(x) x.Id = itm).FirstOrDefault)
                Next
            End If

            Trt.Nom = Nom
            Trt.IdPersonneConcerne = PersonneConcernee
            Trt.IdDureeConservationDonnee = DureeConservationDonnee
            Trt.IdLegitimationPersonnel = LegitimationCaracterePersonnel
            Trt.IdLegitimationSensible = LegitimationCaractereSensible
            Trt.IdFinaliteDonnee = FinaliteDonnee
            Trt.DonneeAJour = DonneeAJour
            Trt.PrincipeProportionnalite = PrincipeProportionnalite
            Trt.GestionSousTraitance = GestionSousTraitance
            Trt.RemContact = RemContact
            Trt.RemDPD = RemDPD
            ' Service and encoder always come from the current user, not from the form.
            Trt.IdService = util.IdService
            Trt.AgentEncodeur = util.DisplayName
            ' The contact is the DisplayName of the first user with IdRole 2 in the same service.
            Trt.AgentContact = context.Utilisateur.Where(Function(x) x.IdRole = 2 AndAlso x.IdService = util.IdService).FirstOrDefault.DisplayName
            Trt.DateCrea = Date.Now
            Trt.DateModif = Date.Now
            Trt.IsActif = True
            ' A new treatment starts active and flagged ToModify.
            Trt.ToModify = True

            context.Traitement.Add(Trt)
            ' The upload and the redirects below use Trt.Id, so the entity is saved before them.
            context.SaveChanges()
            Session("TrtNom") = Trt.Nom

            ' The upload button always ends on Edit for this treatment. When no file was posted,
            ' or the file is not a PDF, nothing is stored and no message is set.
            If Not String.IsNullOrEmpty(uploadFile) Then
                If Not file Is Nothing Then
                    Dim fileName As String = System.IO.Path.GetFileName(file.FileName)
                    Dim path As String = System.IO.Path.Combine(Server.MapPath("~/Fichier"), fileName)
                    ' The extension is the text after the last dot, compared case-insensitively.
                    ' "Rapport.PDF" yields "pdf" and is accepted.
                    Dim extension = fileName.Substring(fileName.LastIndexOf(".") + 1)
                    Dim extAllowed = {"pdf"}
                    If extAllowed.Contains(extension.ToLowerInvariant()) Then
                        ' Files are grouped in one folder per service label under ~/Fichier, and
                        ' the folder is created on first use.
                        If Not System.IO.Directory.Exists(Server.MapPath("~/Fichier/" & context.Service.Where(Function(x) x.Id = Trt.IdService).FirstOrDefault.Libelle)) Then
                            System.IO.Directory.CreateDirectory(Server.MapPath("~/Fichier/" & context.Service.Where(Function(x) x.Id = Trt.IdService).FirstOrDefault.Libelle))
                        End If
                        ' The virtual path from GetAlternatePath replaces the physical path
                        ' computed above. fileName is then re-read from it so that the stored Nom
                        ' includes any " (n)" suffix.
                        path = GetAlternatePath("~/Fichier/" & context.Service.Where(Function(x) x.Id = Trt.IdService).FirstOrDefault.Libelle & "/" & fileName)
                        fileName = path.Substring(path.LastIndexOf("/") + 1)
                        file.SaveAs(Server.MapPath(path))
                        ' Path is stored as the virtual "~/Fichier/..." form, which DeleteDoc
                        ' later maps back with Server.MapPath.
                        Trt.Fichier.Add(New Fichier With {.IdTraitement = Trt.Id, .Path = path, .Nom = fileName})
                        context.SaveChanges()
                        Session("uploadSuccess") = "Fichier uploadé avec succès"
                    End If
                End If
                Return RedirectToAction("Edit", "Traitement", New With {.id = Trt.Id})

            End If
            ' Save-only: the lookups are reloaded and the same form is re-rendered with the saved
            ' entity, so the user stays on the page.
            If Not String.IsNullOrEmpty(Sauvegarder) Then
                ViewBag.donneePers = context.DonneeCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.donneeSens = context.DonneeCaractereSensible.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.supportDonnee = context.SupportDonnee.OrderBy(Function(x) x.Libelle).ToList

                ViewBag.personneConcernee = context.PersonneConcernee.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.conservationDonnee = context.DureeConservationDonnee.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.legitimationPersonnel = context.LegitimationCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.legitimationSensible = context.LegitimationCaractereSensible.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.finaliteDonnee = context.FinaliteDonnee.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.NomDPO = context.Utilisateur.Where(Function(x) x.IdRole = 3).FirstOrDefault.DisplayName
                Return View(Trt)
            End If

            ' Default after creation: continue to the MesureTraitement creation step for this
            ' treatment.
            Return RedirectToAction("Create", "MesureTraitement", New With {.id = Trt.Id})
        Catch dbEx As DbEntityValidationException
            Dim errorMessage = String.Empty

            ' Concatenates each failing entity's type, its state and every property error into one
            ' line. An example is "Entity of type Traitement in state Added has the following
            ' validation errors:- Property: Nom, Error: ...".
            For Each validationErrors As DbEntityValidationResult In dbEx.EntityValidationErrors
                errorMessage &= "Entity of type  " & validationErrors.Entry.Entity.[GetType]().Name & "  in state  " & validationErrors.Entry.State & " has the following validation errors:"

                For Each validationError As DbValidationError In validationErrors.ValidationErrors
                    errorMessage &= "- Property:  " & validationError.PropertyName & ", Error:  " & validationError.ErrorMessage & " "
                Next
            Next

            log.Fatal(errorMessage, dbEx)
            ViewBag.Error = errorMessage
            Return View()

        Catch ex As Exception
            ' The full exception is logged, but only the inner exception text, or an empty string,
            ' reaches ViewBag.Error.
            log.Fatal("Erreur survenue lors de la création d'un traitement :" + Nom + Environment.NewLine + "Inner exception :" + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
            ViewBag.Error = If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty)
            Return View()
        End Try
    End Function

    ' GET: Traitement/Edit/5
    Function Edit(ByVal id As Integer) As ActionResult
        ' Loads the lookup tables sorted by Libelle, the DPO name and the treatment for the edit
        ' form. The model is Nothing when the id is unknown.
        log.Info(Session("Usr").ToString + " :" + "Navigation vers l'édition d'un traitement :" & id)
        ViewBag.donneePers = context.DonneeCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.donneeSens = context.DonneeCaractereSensible.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.supportDonnee = context.SupportDonnee.OrderBy(Function(x) x.Libelle).ToList

        ViewBag.personneConcernee = context.PersonneConcernee.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.conservationDonnee = context.DureeConservationDonnee.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.legitimationPersonnel = context.LegitimationCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.legitimationSensible = context.LegitimationCaractereSensible.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.finaliteDonnee = context.FinaliteDonnee.OrderBy(Function(x) x.Libelle).ToList

        ViewBag.NomDPO = context.Utilisateur.Where(Function(x) x.IdRole = 3).FirstOrDefault.DisplayName

        Return View(context.Traitement.Where(Function(x) x.Id = id).FirstOrDefault)
    End Function

    ''' <summary>
    ''' Removes one attached document and always returns to the treatment's Edit page.
    ''' </summary>
    Function DeleteDoc(ByVal id As Long, ByVal idTrt As Long) As ActionResult
        Try
            Dim util As Utilisateur = Session("Utilisateur")
            ' The document matches only if its treatment belongs to the user's service or the user
            ' has IdRole 3. When nothing matches, fich is Nothing, the next line throws, the Catch
            ' logs it, and nothing is removed.
            Dim fich As Fichier = context.Fichier.Where(Function(x) x.Id = id AndAlso (x.Traitement.IdService = util.IdService OrElse util.IdRole = 3)).FirstOrDefault
            ' The file is deleted from disk before its row, using the virtual path stored at
            ' upload time.
            System.IO.File.Delete(Server.MapPath(fich.Path))
            context.Fichier.Remove(fich)
            context.SaveChanges()
        Catch ex As Exception
            log.Fatal("Erreur lors de la suppression du document :" & id & " | Pour le traitement :" & idTrt, ex)
        End Try

        ' The redirect uses the idTrt parameter rather than the document's own treatment.
        Return RedirectToAction("Edit", "Traitement", New With {.id = idTrt})
    End Function

    ''' <summary>
    ''' Redirects only when Url.IsLocalUrl accepts the value, for example a "/Fichier/..." path; any
    ''' other value gives a 404.
    ''' </summary>
    Function OpenPDF(file As String) As ActionResult
        If Url.IsLocalUrl(file) Then
            Return Redirect(file)
        End If
        Return HttpNotFound()
    End Function
    ''' <summary>
    ''' Overwrites an existing treatment with the posted values and handles the same buttons as
    ''' Create. Uploads, Sauvegarder and the sub-form buttons are checked in that order; the
    ''' sub-form buttons lead to the Edit pages of the related controllers.
    ''' </summary>
    <HttpPost()>
    Function Edit(ByVal id As Integer, Nom As String, DonneePers As Long(), donneeSens As Long(), SupportDonnee As Long(), IdPersonneConcerne As Long, IdDureeConservationDonnee As Long, IdLegitimationPersonnel As Long, IdLegitimationSensible As Long, IdFinaliteDonnee As Long, DonneeAJour As Boolean?, PrincipeProportionnalite As String, GestionSousTraitance As String, RemContact As String, RemDPD As String, MsrPrevue As String, AccIll As String, ModNonDesi As String, DispDonn As String, Sauvegarder As String, uploadFile As String, openPDF As String, ByVal file As HttpPostedFileBase, ByVal collection As FormCollection) As ActionResult
        Try
            log.Info(Session("Usr").ToString + " :" + "Edition d'un traitement ID:" + id.ToString + " | " + "Nom :" + Nom)
            Dim Trt As Traitement = context.Traitement.Where(Function(x) x.Id = id).FirstOrDefault
            ' The upload message is cleared on every post, so it shows only after the upload that
            ' set it.
            Session("uploadSuccess") = String.Empty
            ' On binding errors a new, unsaved Traitement with only the posted Nom is shown
            ' instead of the stored one.
            If Not ModelState.IsValid Then
                ViewBag.donneePers = context.DonneeCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.donneeSens = context.DonneeCaractereSensible.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.supportDonnee = context.SupportDonnee.OrderBy(Function(x) x.Libelle).ToList

                ViewBag.personneConcernee = context.PersonneConcernee.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.conservationDonnee = context.DureeConservationDonnee.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.legitimationPersonnel = context.LegitimationCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.legitimationSensible = context.LegitimationCaractereSensible.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.finaliteDonnee = context.FinaliteDonnee.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.NomDPO = context.Utilisateur.Where(Function(x) x.IdRole = 3).FirstOrDefault.DisplayName
                Return View(New Traitement With {.Nom = Nom})
            End If

            Dim util = DirectCast(Session("Utilisateur"), Utilisateur)
            ' Each collection is emptied and saved in both branches, then refilled from the posted
            ' ids. An absent array therefore means no selection, and the relation ends up empty.
            If Not DonneePers Is Nothing Then
                Trt.DonneeCaracterePersonnel.Clear()
                context.SaveChanges()
                For Each itm As Long In DonneePers
                    Trt.DonneeCaracterePersonnel.Add(context.DonneeCaracterePersonnel.Where(Function(x) x.Id = itm).FirstOrDefault)
                Next
            Else
                Trt.DonneeCaracterePersonnel.Clear()
                context.SaveChanges()
            End If
            If Not donneeSens Is Nothing Then
                Trt.DonneeCaractereSensible.Clear()
                context.SaveChanges()
                For Each itm As Long In donneeSens
                    Trt.DonneeCaractereSensible.Add(context.DonneeCaractereSensible.Where(Function(x) x.Id = itm).FirstOrDefault)
                Next
            Else
                Trt.DonneeCaractereSensible.Clear()
                context.SaveChanges()
            End If
            If Not SupportDonnee Is Nothing Then
                Trt.SupportDonnee.Clear()
                context.SaveChanges()
                For Each itm As Long In SupportDonnee
                    Trt.SupportDonnee.Add(context.SupportDonnee.Where(Function(x) x.Id = itm).FirstOrDefault)
                Next
            Else
                Trt.SupportDonnee.Clear()
                context.SaveChanges()
            End If

            Trt.Nom = Nom
            Trt.IdPersonneConcerne = IdPersonneConcerne
            Trt.IdDureeConservationDonnee = IdDureeConservationDonnee
            Trt.IdLegitimationPersonnel = IdLegitimationPersonnel
            Trt.IdLegitimationSensible = IdLegitimationSensible
            Trt.IdFinaliteDonnee = IdFinaliteDonnee
            Trt.DonneeAJour = DonneeAJour
            Trt.PrincipeProportionnalite = PrincipeProportionnalite
            Trt.GestionSousTraitance = GestionSousTraitance
            Trt.RemContact = RemContact
            Trt.RemDPD = RemDPD
            ' Only users with IdRole 1 take over the treatment, setting its service and encoder to
            ' their own. Other roles keep the stored values.
            If util.IdRole = 1 Then
                Trt.IdService = util.IdService
                Trt.AgentEncodeur = util.DisplayName
            End If
            ' The contact is refreshed from the first IdRole 2 user of the treatment's service.
            ' The null-conditional and If keep the current AgentContact when that service has no
            ' such user.
            Trt.AgentContact = If(context.Utilisateur.Where(Function(x) x.IdRole = 2 AndAlso x.IdService = Trt.IdService).FirstOrDefault?.DisplayName, Trt.AgentContact)
            Trt.DateModif = Date.Now
            ' Every successful edit sets IsActif, so saving a deactivated treatment through this
            ' form reactivates it.
            Trt.IsActif = True

            context.SaveChanges()
            Session("TrtNom") = Trt.Nom

            ' Same PDF rules as Create, except that the folder name comes from the treatment's
            ' Service navigation property instead of a lookup by IdService.
            If Not String.IsNullOrEmpty(uploadFile) Then
                If Not file Is Nothing Then

                    Dim fileName As String = System.IO.Path.GetFileName(file.FileName)
                    Dim extension = fileName.Substring(fileName.LastIndexOf(".") + 1)
                    Dim extAllowed = {"pdf"}
                    Dim path As String = System.IO.Path.Combine(Server.MapPath("~/Fichier"), fileName)
                    If extAllowed.Contains(extension.ToLowerInvariant()) Then
                        If Not System.IO.Directory.Exists(Server.MapPath("~/Fichier/" & Trt.Service.Libelle)) Then
                            System.IO.Directory.CreateDirectory(Server.MapPath("~/Fichier/" & Trt.Service.Libelle))
                        End If
                        path = GetAlternatePath("~/Fichier/" & Trt.Service.Libelle & "/" & fileName)
                        fileName = path.Substring(path.LastIndexOf("/") + 1)
                        file.SaveAs(Server.MapPath(path))
                        Trt.Fichier.Add(New Fichier With {.IdTraitement = Trt.Id, .Path = path, .Nom = fileName})
                        context.SaveChanges()
                        Session("uploadSuccess") = "Fichier uploadé avec succès"
                    End If
                End If
                Return RedirectToAction("Edit", "Traitement", New With {.id = Trt.Id})
            End If
            ' Save-only path: the lookups are reloaded and the edited entity is re-rendered.
            If Not String.IsNullOrEmpty(Sauvegarder) Then
                ViewBag.donneePers = context.DonneeCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.donneeSens = context.DonneeCaractereSensible.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.supportDonnee = context.SupportDonnee.OrderBy(Function(x) x.Libelle).ToList

                ViewBag.personneConcernee = context.PersonneConcernee.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.conservationDonnee = context.DureeConservationDonnee.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.legitimationPersonnel = context.LegitimationCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.legitimationSensible = context.LegitimationCaractereSensible.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.finaliteDonnee = context.FinaliteDonnee.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.NomDPO = context.Utilisateur.Where(Function(x) x.IdRole = 3).FirstOrDefault.DisplayName
                Return View(Trt)
            End If
            If Not String.IsNullOrEmpty(AccIll) Then
                Return RedirectToAction("Edit", "AccesIllegitime", New With {.id = Trt.Id})
            End If

            If Not String.IsNullOrEmpty(ModNonDesi) Then
                Return RedirectToAction("Edit", "ModificationNonDesiree", New With {.id = Trt.Id})
            End If

            If Not String.IsNullOrEmpty(DispDonn) Then
                Return RedirectToAction("Edit", "DisparitionDonnee", New With {.id = Trt.Id})
            End If

            ' Default continuation is the MesureTraitement edit step.
            Return RedirectToAction("Edit", "MesureTraitement", New With {.id = Trt.Id})
        Catch dbEx As DbEntityValidationException
            Dim errorMessage = String.Empty

            For Each validationErrors As DbEntityValidationResult In dbEx.EntityValidationErrors
                errorMessage &= "Entity of type  " & validationErrors.Entry.Entity.[GetType]().Name & "  in state  " & validationErrors.Entry.State & " has the following validation errors:"

                For Each validationError As DbValidationError In validationErrors.ValidationErrors
                    errorMessage &= "- Property:  " & validationError.PropertyName & ", Error:  " & validationError.ErrorMessage & " "
                Next
            Next

            log.Fatal(errorMessage, dbEx)
            ViewBag.Error = errorMessage
            Return View()
        Catch ex As Exception
            log.Fatal("Erreur lors de l'édition d'un traitement, ID :" + id.ToString + " | " + "Nom :" + Nom + Environment.NewLine + "Inner exception :" + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
            ViewBag.Error = If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty)
            Return View()
        End Try
    End Function

    ''' <summary>
    ''' Returns a virtual path that is not yet taken on disk by appending " (n)" before the
    ''' extension. The callers only pass names that passed the ".pdf" check, so the name always
    ''' contains the dot that the Substring below relies on.
    ''' </summary>
    Private Function GetAlternatePath(path As String) As String
        Dim Extension As String
        ' FileInfo only splits the name and extension of the given path; existence is tested
        ' separately through Server.MapPath.
        Dim OriginalFile As New FileInfo(path)
        Extension = OriginalFile.Extension
        Dim FileNameWithoutExtension = OriginalFile.Name.Substring(0, OriginalFile.Name.LastIndexOf("."))
        Dim AlternateFileName As String = path
        Dim Counter As Integer = 1

        ' Each candidate is rebuilt from the original path with the next counter, so suffixes
        ' never stack. If "~/Fichier/Fin/a.pdf" and "~/Fichier/Fin/a (1).pdf" exist, the result is
        ' "~/Fichier/Fin/a (2).pdf".
        While (IO.File.Exists(Server.MapPath(AlternateFileName)))
            AlternateFileName = path.Substring(0, path.LastIndexOf("/"c)) & "/" & FileNameWithoutExtension.Trim() + " (" & Counter & ")" & Extension
            Counter = Counter + 1
        End While

        Return AlternateFileName
    End Function
    ''' <summary>
    ''' Deactivates a treatment by clearing IsActif; the row is kept and then appears in
    ''' IndexDesactive. An unknown id changes nothing, and errors are logged before returning to
    ''' Index.
    ''' </summary>
    Function Desactive(ByVal id As Long) As ActionResult
        Try
            log.Info(Session("Usr").ToString + " :" + "Désactivation du traitement ID :" & id)
            Dim trt As Traitement = context.Traitement.Where(Function(x) x.Id = id).FirstOrDefault
            If Not trt Is Nothing Then
                trt.IsActif = False
                context.SaveChanges()
            End If
        Catch ex As Exception
            log.Fatal("Erreur lors de la désactivation du traitement ID:" & id.ToString + Environment.NewLine + "Inner exception :" + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
        End Try

        Return RedirectToAction("Index", "Traitement")
    End Function


    ''' <summary>
    ''' Reverses Desactive by setting IsActif again. Unknown ids are ignored, and the action returns
    ''' to the deactivated list rather than to Index.
    ''' </summary>
    Function Active(ByVal id As Long) As ActionResult
        Try
            log.Info(Session("Usr").ToString + " :" + "Activation d'un traitement désactivé :" & id)
            Dim trt As Traitement = context.Traitement.Where(Function(x) x.Id = id).FirstOrDefault
            If Not trt Is Nothing Then
                trt.IsActif = True
                context.SaveChanges()
            End If
        Catch ex As Exception
            log.Fatal("Erreur lors de l'activation d'un traitement désactivé :" & id.ToString + Environment.NewLine + "Inner exception :" + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
        End Try

        Return RedirectToAction("IndexDesactive", "Traitement")
    End Function
End Class
End Namespace
