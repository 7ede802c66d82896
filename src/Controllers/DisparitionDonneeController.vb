Imports System.Web.Mvc

Namespace Controllers
Public Class DisparitionDonneeController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' A single data context serves every action of this controller instance. Entities it loads are
    ''' tracked, so changes to them are written by the next SaveChanges on the same context.
    ''' </summary>
    Dim context As RegistreTraitementContext = New RegistreTraitementContext()
    Dim email As Notification = New Notification()
    ''' <summary>
    ''' The logger is shared by all instances and named after the declaring type, which is found by
    ''' reflection on the method running the initializer.
    ''' </summary>
    Public Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ' GET: DisparitionDonnee/Details/5
    Function Details(ByVal id As Integer) As ActionResult
        ' Session("Usr") must already be set; if it is Nothing, ToString throws before any query
        ' runs.
        log.Info(Session("Usr").ToString() + " :Navigation vers le détails de la page des risques de disparition de données. Traitement :" & id)

        ' Only measures of this treatment are offered, sorted by title. The lookup lists are
        ' sorted by label or by Id, so the view shows them in a stable order.
        ViewBag.MesureTraitement = context.MesureTraitement.Where(Function(x) x.IdTraitement = id).OrderBy(Function(x) x.Titre).ToList()
        ViewBag.SourceMenace = context.SourceMenace.OrderBy(Function(x) x.Libelle).ToList()
        ViewBag.SourceRisque = context.SourceRisque.OrderBy(Function(x) x.Libelle).ToList()
        ViewBag.Vraisemblance = context.Vraisemblance.OrderBy(Function(x) x.Id).ToList()
        ViewBag.Gravite = context.Gravite.OrderBy(Function(x) x.Id).ToList()
        ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = id).ToList()
        ' If no Traitement has this id, trt is Nothing and the View call below throws.
        Dim trt As Traitement = context.Traitement.FirstOrDefault(Function(x) x.Id = id)
        ' Keeps the loaded treatment in session so later requests can reach it without reloading
        ' it.
        Session("trt") = trt

        ' The model is the treatment's DisparitionDonnee and may be Nothing when no analysis has
        ' been saved yet.
        Return View(trt.DisparitionDonnee)

    End Function

    ''' <summary>
    ''' Every submit button of the details form posts here, and each button's name arrives as a
    ''' parameter. A browser sends only the clicked button's name, so exactly one of these strings
    ''' is normally non-empty, and the order of the checks below decides which action runs.
    ''' </summary>
    <HttpPost>
    Public Function Test(ByVal id As Long, ByVal PrcpFond As String, ByVal Msrprevue As String, ByVal AccIll As String _
                               , ByVal ModNonDesi As String, ByVal DispDonn As String, ByVal Precedent As String _
                               , ByVal retourAcc As String, ByVal Amodif As String, ByVal Valide As String _
                               , ByVal retourModif As String) As ActionResult


        ' The treatment is loaded before any branch runs, because the status branches change it
        ' and save it through the same context.
        Dim trt As Traitement = context.Traitement.FirstOrDefault(Function(x) x.Id = id)

        ' Going back to the list changes nothing and is checked first.
        If Not String.IsNullOrEmpty(retourAcc) Then
            Return Me.RedirectToAction("Index", "Traitement")
        End If

        ' Sends the treatment back for rework whatever the user's role: IsValid is cleared and
        ' ToModify is set. The mail goes to the user whose DisplayName equals trt.AgentEncodeur.
        ' Because the flags are tracked, SaveChanges writes them in one update.
        If Not String.IsNullOrEmpty(retourModif) Then
            trt.IsValid = False
            trt.ToModify = True
            email.sendMail(Session("Utilisateur").LogonName.ToString(),
                                   context.Utilisateur.FirstOrDefault(Function(x) x.DisplayName = trt.AgentEncodeur).LogonName.ToString(), trt.Nom.ToString(), "Modification")
            context.SaveChanges()
            Return Me.RedirectToAction("Index", "Traitement")
        End If


        If Not String.IsNullOrEmpty(Amodif) Then
            ' Only role Id 2 or 3 clears a control flag. For any other role no flag is cleared,
            ' but ToModify is still set and the mail is still sent.
            Select Case CType(Session("Utilisateur"), Utilisateur).Role.Id
                Case 2
                    trt.ToControlContact = False
                Case 3
                    trt.ToControlDPD = False
            End Select
            email.sendMail(Session("Utilisateur").LogonName.ToString(),
                                   context.Utilisateur.FirstOrDefault(Function(x) x.DisplayName = trt.AgentEncodeur).LogonName.ToString(), trt.Nom.ToString(), "Modification")
            trt.ToModify = True
            context.SaveChanges()
            Return Me.RedirectToAction("Index", "Traitement")
        End If

        If Not String.IsNullOrEmpty(Valide) Then
            ' Validation moves the treatment one step on. Role 2 hands it from ToControlContact to
            ' ToControlDPD. Role 3 clears ToControlDPD and sets IsValid. For example, a role 2
            ' user's click leaves ToControlContact=False and ToControlDPD=True. Other roles only
            ' trigger the mail.
            Select Case CType(Session("Utilisateur"), Utilisateur).Role.Id
                Case 2
                    trt.ToControlContact = False
                    trt.ToControlDPD = True
                Case 3
                    trt.ToControlDPD = False
                    trt.IsValid = True
            End Select
            email.sendMail(Session("Utilisateur").LogonName.ToString(),
                                   context.Utilisateur.FirstOrDefault(Function(x) x.DisplayName = trt.AgentEncodeur).LogonName.ToString(), trt.Nom.ToString(), "Validation")
            context.SaveChanges()
            Return Me.RedirectToAction("Index", "Traitement")
        End If

        ' The treatment and its name go into session before the navigation redirects, so the
        ' target page can read them.
        Session("TrtNom") = trt.Nom
        Session("Trt") = trt

        ' The navigation buttons lead to the Details page of the matching section. Precedent leads
        ' to ModificationNonDesiree, which is also where ModNonDesi leads.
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
            Return RedirectToAction("Details", "ModificationNonDesiree", New With {.id = id})
        End If

        If Not String.IsNullOrEmpty(PrcpFond) Then
            Return RedirectToAction("Details", "Traitement", New With {.id = id})
        End If

        ' With no recognised button, the same details page reloads.
        Return RedirectToAction("Details", "DisparitionDonnee", New With {.id = id})
    End Function


    ' GET: DisparitionDonnee/Create
    Function Create() As ActionResult

        ' The id comes from the route, not from a parameter, and is converted to Long implicitly.
        ' A missing route id makes this conversion throw.
        Dim IdTraitement As Long = RouteData.Values("id")
        log.Info(Session("Usr").ToString() + " :Navigation vers la page de création des risques de disparition de données pour le traitement :" & IdTraitement)

        ' These are the same lookup lists as in Details. They are needed because the create view
        ' has no model to take them from.
        ViewBag.MesureTraitement = context.MesureTraitement.Where(Function(x) x.IdTraitement = IdTraitement).OrderBy(Function(x) x.Titre).ToList()
        ViewBag.SourceMenace = context.SourceMenace.OrderBy(Function(x) x.Libelle).ToList()
        ViewBag.SourceRisque = context.SourceRisque.OrderBy(Function(x) x.Libelle).ToList()
        ViewBag.Vraisemblance = context.Vraisemblance.OrderBy(Function(x) x.Id).ToList()
        ViewBag.Gravite = context.Gravite.OrderBy(Function(x) x.Id).ToList()
        ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = IdTraitement).ToList()
        Return View()
    End Function

    ' POST: DisparitionDonnee/Create
    <HttpPost>
    Public Function Create(ByVal srcMenace() As Long, ByVal srcRisque() As Long, ByVal msrRisque() As Long _
                          , ByVal idGravite As Long, ByVal idVraisemblance As Long, ByVal PrcpFond As String _
                          , ByVal MsrPrevue As String, ByVal AccIll As String, ByVal ModNonDesi As String _
                          , ByVal DispDonn As String, ByVal Precedent As String, ByVal Enregistrer As String _
                          , ByVal ValidCtc As String, ByVal uploadFile As String, ByVal openPDF As String _
                          , ByVal file As System.Web.HttpPostedFileBase, ByVal collection As FormCollection) As ActionResult

        ' Declared outside the Try so the Catch block can still use it to reload the lists. If
        ' reading the route fails, it stays 0.
        Dim IdTraitement As Long

        Try
            IdTraitement = RouteData.Values("id")
            log.Info(Session("Usr").ToString() + " :Création des mesures contres les risques de disparition de données pour le traitement :" & IdTraitement)
            ' If no treatment matches, using trt below throws; the Catch block then logs the error
            ' and shows the form again.
            Dim trt As Traitement = context.Traitement.FirstOrDefault(Function(x) x.Id = IdTraitement)

            ' The new analysis takes its severity and likelihood from the posted ids without any
            ' check against the lookup tables.
            Dim msr As DisparitionDonnee = New DisparitionDonnee()
            msr.IdGravite = idGravite
            msr.IdVraisemblance = idVraisemblance

            ' The multi-select arrays are Nothing when the user picks nothing, hence the guard.
            ' Each id is resolved to a tracked entity so that EF writes the many-to-many links. An
            ' id with no match adds Nothing to the collection.
            If Not srcMenace Is Nothing Then
                For Each idM As Long In srcMenace
                    msr.SourceMenace.Add(context.SourceMenace.FirstOrDefault(Function(x) x.Id = idM))
                Next
            End If
            If Not srcRisque Is Nothing Then
                For Each idR As Long In srcRisque
                    msr.SourceRisque.Add(context.SourceRisque.FirstOrDefault(Function(x) x.Id = idR))
                Next
            End If
            If Not msrRisque Is Nothing Then
                For Each idMsr As Long In msrRisque
                    msr.MesureTraitement.Add(context.MesureTraitement.FirstOrDefault(Function(x) x.Id = idMsr))
                Next
            End If


            ' Saving a draft sets ToModify and clears both control flags.
            If Not String.IsNullOrEmpty(Enregistrer) Then
                trt.ToModify = True
                trt.ToControlContact = False
                trt.ToControlDPD = False
            End If

            ' Submitting for contact verification runs after the draft block. If both buttons were
            ' posted, this block's flags win and the mail goes to the user named by
            ' trt.AgentContact.
            If Not String.IsNullOrEmpty(ValidCtc) Then
                trt.ToModify = False
                trt.ToControlContact = True
                trt.ToControlDPD = False
                email.sendMail(Session("Utilisateur").LogonName.ToString(),
                                   context.Utilisateur.FirstOrDefault(Function(x) x.DisplayName = trt.AgentContact).LogonName.ToString(), trt.Nom.ToString(), "Verification")
            End If

            ' A single SaveChanges inserts the analysis, links it to the treatment and writes the
            ' status flags.
            trt.IsActif = True
            trt.DisparitionDonnee = msr
            context.SaveChanges()

            ' The upload runs only after the analysis is saved, so a failed upload cannot lose the
            ' form data. The file is stored under a folder named after the treatment's service,
            ' and that folder is created on first use.
            If Not String.IsNullOrEmpty(uploadFile) Then
                If (file IsNot Nothing) AndAlso Fichier.EstAutorise(file.FileName) Then
                    'get the file name of the posted image
                    Dim filename As String = System.IO.Path.GetFileName(file.FileName)
                    'get the complete folder path and store the file inside it.
                    Dim Path As String = System.IO.Path.Combine(Server.MapPath("~/Fichier"), filename)

                    If Not IO.Directory.Exists(Server.MapPath("~/Fichier/" + trt.Service.Libelle)) Then
                        IO.Directory.CreateDirectory(Server.MapPath("~/Fichier/" + trt.Service.Libelle))
                    End If

                    ' GetAlternatePath picks a free virtual path. The stored name is taken from
                    ' that path, so a renamed file is recorded under its new name, for example
                    ' "doc (1).pdf".
                    Path = GetAlternatePath("~/Fichier/" + trt.Service.Libelle + "/" + filename)
                    filename = Path.Substring(Path.LastIndexOf("/") + 1)
                    file.SaveAs(Server.MapPath(Path))

                    ' The Fichier row keeps the virtual path, which DeleteDoc later maps back to
                    ' disk.
                    trt.Fichier.Add(New Fichier() With {.IdTraitement = trt.Id, .Path = Path, .Nom = filename})

                    context.SaveChanges()
                    Session("uploadSuccess") = "Fichier uploadé avec succès"
                End If
                ' After an upload the user goes to Edit whether or not a file was accepted,
                ' because the analysis now exists.
                Return RedirectToAction("Edit", "DisparitionDonnee", New With {.id = trt.Id})
            End If


            If Not String.IsNullOrEmpty(PrcpFond) Then
                Return RedirectToAction("Edit", "Traitement", New With {.id = trt.Id})
            End If

            If Not String.IsNullOrEmpty(AccIll) Then
                Return RedirectToAction("Edit", "AccesIllegitime", New With {.id = trt.Id})
            End If

            If Not String.IsNullOrEmpty(ModNonDesi) Then
                Return RedirectToAction("Edit", "ModificationNonDesiree", New With {.id = trt.Id})
            End If

            If Not String.IsNullOrEmpty(DispDonn) Then
                Return RedirectToAction("Edit", "DisparitionDonnee", New With {.id = trt.Id})
            End If

            ' Draft and verification both end on the treatment list. These checks come after the
            ' navigation buttons, so a navigation button takes priority.
            If Not String.IsNullOrEmpty(Enregistrer) Then
                Return RedirectToAction("Index", "Traitement")
            End If

            If Not String.IsNullOrEmpty(ValidCtc) Then
                Return RedirectToAction("Index", "Traitement")
            End If

            If Not String.IsNullOrEmpty(Precedent) Then
                Return RedirectToAction("Edit", "ModificationNonDesiree", New With {.id = trt.Id})
            End If

            ' With no recognised button, the flow goes on to the measures section in edit mode.
            Return RedirectToAction("Edit", "MesureTraitement", New With {.id = trt.Id})
        Catch ex As Exception
            ' Both the exception and its inner exception are logged, because EF usually puts the
            ' database cause in the inner one.
            log.Error("Une erreur est survenue lors de la création des mesures contres les risques de disparition de données pour le traitement :" & IdTraitement & Environment.NewLine &
                      "Inner exception :" & Environment.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), ""), ex)
            ViewBag.MesureTraitement = context.MesureTraitement.Where(Function(x) x.IdTraitement = IdTraitement).OrderBy(Function(x) x.Titre).ToList()
            ViewBag.SourceMenace = context.SourceMenace.OrderBy(Function(x) x.Libelle).ToList()
            ViewBag.SourceRisque = context.SourceRisque.OrderBy(Function(x) x.Libelle).ToList()
            ViewBag.Vraisemblance = context.Vraisemblance.OrderBy(Function(x) x.Id).ToList()
            ViewBag.Gravite = context.Gravite.OrderBy(Function(x) x.Id).ToList()
            ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = IdTraitement).ToList()
            ' The form is shown again with fresh lookup lists but no model, so the user's
            ' selections are not refilled.
            Return View()
        End Try

    End Function

    ' GET: DisparitionDonnee/Edit/5
    Function Edit(ByVal id As Integer) As ActionResult
        ' Mirrors Details, but renders the editable form for the same model.
        log.Info(Session("Usr").ToString() + " :Navigation vers la page d'édition des mesures contre les risques de disparition de données pour le traitement :" & id)

        ViewBag.MesureTraitement = context.MesureTraitement.Where(Function(x) x.IdTraitement = id).OrderBy(Function(x) x.Titre).ToList()
        ViewBag.SourceMenace = context.SourceMenace.OrderBy(Function(x) x.Libelle).ToList()
        ViewBag.SourceRisque = context.SourceRisque.OrderBy(Function(x) x.Libelle).ToList()
        ViewBag.Vraisemblance = context.Vraisemblance.OrderBy(Function(x) x.Id).ToList()
        ViewBag.Gravite = context.Gravite.OrderBy(Function(x) x.Id).ToList()
        ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = id).ToList()
        Dim trt As Traitement = context.Traitement.FirstOrDefault(Function(x) x.Id = id)
        Session("trt") = trt

        ' As in Details, a missing treatment makes this line throw.
        Return View(trt.DisparitionDonnee)

    End Function

    ' POST: DisparitionDonnee/Edit/5
    <HttpPost>
    Public Function Edit(ByVal id As Integer, ByVal srcMenace() As Long, ByVal srcRisque() As Long, ByVal msrRisque() As Long _
                         , ByVal idGravite As Long, ByVal idVraisemblance As Long, ByVal PrcpFond As String _
                         , ByVal MsrPrevue As String, ByVal AccIll As String, ByVal ModNonDesi As String _
                         , ByVal DispDonn As String, ByVal Precedent As String, ByVal Enregistrer As String _
                         , ByVal ValidCtc As String, ByVal ValidDpo As String, ByVal toModif As String, ByVal uploadFile As String, ByVal openPDF As String _
                         , ByVal file As System.Web.HttpPostedFileBase, ByVal collection As FormCollection) As ActionResult
        ' The outer Try catches failures that happen before the inner Try, such as in
        ' BeginTransaction. Its Catch uses the action's id parameter, because IdTraitement is only
        ' in scope inside the block.
        Try
            Dim IdTraitement As Long
            Dim transaction = context.Database.BeginTransaction() ' l'ancienne analyse n'est effacée qu'avec l'enregistrement de la nouvelle
            Try
                IdTraitement = RouteData.Values("id")


                log.Info(Session("Usr").ToString() + " :Edition des mesures contre les risques de disparition de données pour le traitement :" & IdTraitement)
                Dim trt As Traitement = context.Traitement.FirstOrDefault(Function(x) x.Id = IdTraitement)

                ' The analysis is replaced, never updated in place. Clearing the three collections
                ' first removes the join rows, and resetting IdDispDonnee removes the treatment's
                ' reference, so the delete is not blocked by those links.
                If Not trt.DisparitionDonnee Is Nothing Then
                    If Not trt.DisparitionDonnee.SourceMenace Is Nothing Then
                        trt.DisparitionDonnee.SourceMenace.Clear()
                    End If
                    If Not trt.DisparitionDonnee.SourceRisque Is Nothing Then
                        trt.DisparitionDonnee.SourceRisque.Clear()
                    End If
                    If Not trt.DisparitionDonnee.MesureTraitement Is Nothing Then
                        trt.DisparitionDonnee.MesureTraitement.Clear()
                    End If

                    context.DisparitionDonnee.Remove(trt.DisparitionDonnee)
                    trt.IdDispDonnee = Nothing
                    ' This SaveChanges runs inside the open transaction. The deletion stays
                    ' uncommitted until the new analysis is saved below.
                    context.SaveChanges()
                End If


                ' The new analysis is built exactly as in Create, from the posted ids.
                Dim msr As DisparitionDonnee = New DisparitionDonnee()
                msr.IdGravite = idGravite
                msr.IdVraisemblance = idVraisemblance

                If Not srcMenace Is Nothing Then
                    For Each idM As Long In srcMenace
                        msr.SourceMenace.Add(context.SourceMenace.FirstOrDefault(Function(x) x.Id = idM))
                    Next
                End If
                If Not srcRisque Is Nothing Then
                    For Each idR As Long In srcRisque
                        msr.SourceRisque.Add(context.SourceRisque.FirstOrDefault(Function(x) x.Id = idR))
                    Next
                End If
                If Not msrRisque Is Nothing Then
                    For Each idMsr As Long In msrRisque
                        msr.MesureTraitement.Add(context.MesureTraitement.FirstOrDefault(Function(x) x.Id = idMsr))
                    Next
                End If

                If Not String.IsNullOrEmpty(Enregistrer) Then
                    trt.ToModify = True
                    trt.ToControlContact = False
                    trt.ToControlDPD = False
                End If

                If Not String.IsNullOrEmpty(ValidCtc) Then
                    trt.ToModify = False
                    trt.ToControlContact = True
                    trt.ToControlDPD = False
                    email.sendMail(Session("Utilisateur").LogonName.ToString(),
                                       context.Utilisateur.FirstOrDefault(Function(x) x.DisplayName = trt.AgentContact).LogonName.ToString(), trt.Nom.ToString(), "Verification")
                End If

                ' The DPO hand-off mails the first user found with IdRole 3. If none exists,
                ' LogonName on Nothing throws and the transaction is rolled back.
                If Not String.IsNullOrEmpty(ValidDpo) Then
                    trt.ToModify = False
                    trt.ToControlContact = False
                    trt.ToControlDPD = True
                    email.sendMail(Session("Utilisateur").LogonName.ToString(),
                                       context.Utilisateur.FirstOrDefault(Function(x) x.IdRole = 3).LogonName.ToString(), trt.Nom.ToString(), "Verification")
                End If

                ' The status blocks run in this order, so when several buttons are posted the last
                ' non-empty one decides the flags. For example, ValidCtc plus toModif ends with
                ' ToModify=True and both control flags cleared.
                If Not String.IsNullOrEmpty(toModif) Then
                    trt.ToModify = True
                    trt.ToControlContact = False
                    trt.ToControlDPD = False
                    email.sendMail(Session("Utilisateur").LogonName.ToString(),
                                       context.Utilisateur.FirstOrDefault(Function(x) x.DisplayName = trt.AgentEncodeur).LogonName.ToString(), trt.Nom.ToString(), "Modification")
                End If

                trt.IsActif = True
                trt.DisparitionDonnee = msr
                context.SaveChanges()
                ' The commit makes the removal and the insert final together. Any exception before
                ' it reaches the inner Catch, where Dispose rolls back the uncommitted
                ' transaction.
                transaction.Commit()
                transaction.Dispose()


                ' The upload happens after the commit, so its SaveChanges is outside the
                ' transaction. An upload failure here leaves the new analysis saved.
                If Not String.IsNullOrEmpty(uploadFile) Then
                    If (file IsNot Nothing) AndAlso Fichier.EstAutorise(file.FileName) Then
                        'get the file name of the posted image
                        Dim filename As String = System.IO.Path.GetFileName(file.FileName)
                        'get the complete folder path and store the file inside it.
                        Dim Path As String = System.IO.Path.Combine(Server.MapPath("~/Fichier"), filename)

                        If Not IO.Directory.Exists(Server.MapPath("~/Fichier/" + trt.Service.Libelle)) Then
                            IO.Directory.CreateDirectory(Server.MapPath("~/Fichier/" + trt.Service.Libelle))
                        End If

                        Path = GetAlternatePath("~/Fichier/" + trt.Service.Libelle + "/" + filename)
                        filename = Path.Substring(Path.LastIndexOf("/") + 1)
                        file.SaveAs(Server.MapPath(Path))

                        trt.Fichier.Add(New Fichier() With {.IdTraitement = trt.Id, .Path = Path, .Nom = filename})

                        context.SaveChanges()
                        Session("uploadSuccess") = "Fichier uploadé avec succès"
                    End If
                    Return RedirectToAction("Edit", "DisparitionDonnee", New With {.id = trt.Id})
                End If

                If Not String.IsNullOrEmpty(PrcpFond) Then
                    Return RedirectToAction("Edit", "Traitement", New With {.id = trt.Id})
                End If

                If Not String.IsNullOrEmpty(AccIll) Then
                    Return RedirectToAction("Edit", "AccesIllegitime", New With {.id = trt.Id})
                End If

                If Not String.IsNullOrEmpty(ModNonDesi) Then
                    Return RedirectToAction("Edit", "ModificationNonDesiree", New With {.id = trt.Id})
                End If

                If Not String.IsNullOrEmpty(DispDonn) Then
                    Return RedirectToAction("Edit", "DisparitionDonnee", New With {.id = trt.Id})
                End If

                ' Unlike Create, Edit handles MsrPrevue and leads to the measures section.
                If Not String.IsNullOrEmpty(MsrPrevue) Then
                    Return RedirectToAction("Edit", "MesureTraitement", New With {.id = trt.Id})
                End If


                If Not String.IsNullOrEmpty(Enregistrer) Then
                    Return RedirectToAction("Index", "Traitement")
                End If

                If Not String.IsNullOrEmpty(ValidCtc) Then
                    Return RedirectToAction("Index", "Traitement")
                End If

                If Not String.IsNullOrEmpty(ValidDpo) Then
                    Return RedirectToAction("Index", "Traitement")
                End If

                If Not String.IsNullOrEmpty(Precedent) Then
                    Return RedirectToAction("Edit", "ModificationNonDesiree", New With {.id = trt.Id})
                End If

                ' With no recognised button, Edit returns to the treatment list.
                Return RedirectToAction("Index", "Traitement")
            Catch ex As Exception
                ' Disposing without a commit rolls back the deletion and the insert. If the
                ' exception came after the commit, Dispose has already been called once.
                transaction.Dispose()
                log.Fatal("Erreur lors de l'édition des mesures contre les risques de disparition de données pour le traitement :" & IdTraitement & Environment.NewLine &
                          "Inner exception :" & Environment.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), ""), ex)
                ' IdTraitement may still be 0 here if reading the route failed, and then the lists
                ' filtered by treatment come back empty.
                ViewBag.MesureTraitement = context.MesureTraitement.Where(Function(x) x.IdTraitement = IdTraitement).OrderBy(Function(x) x.Titre).ToList()
                ViewBag.SourceMenace = context.SourceMenace.OrderBy(Function(x) x.Libelle).ToList()
                ViewBag.SourceRisque = context.SourceRisque.OrderBy(Function(x) x.Libelle).ToList()
                ViewBag.Vraisemblance = context.Vraisemblance.OrderBy(Function(x) x.Id).ToList()
                ViewBag.Gravite = context.Gravite.OrderBy(Function(x) x.Id).ToList()
                ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = IdTraitement).ToList()
                Return View()
            End Try
        Catch ex As Exception
            log.Fatal("Erreur lors de l'édition des mesures contre les risques de disparition de données pour le traitement :" & Environment.NewLine &
                      "Inner exception :" & Environment.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), ""), ex)
            ViewBag.MesureTraitement = context.MesureTraitement.Where(Function(x) x.IdTraitement = id).OrderBy(Function(x) x.Titre).ToList()
            ViewBag.SourceMenace = context.SourceMenace.OrderBy(Function(x) x.Libelle).ToList()
            ViewBag.SourceRisque = context.SourceRisque.OrderBy(Function(x) x.Libelle).ToList()
            ViewBag.Vraisemblance = context.Vraisemblance.OrderBy(Function(x) x.Id).ToList()
            ViewBag.Gravite = context.Gravite.OrderBy(Function(x) x.Id).ToList()
            ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = id).ToList()
            Return View()
        End Try

    End Function

    ''' <summary>
    ''' Deletes an attached document and always returns to the Edit page of treatment idTrt, whether
    ''' or not the deletion succeeded.
    ''' </summary>
    Function DeleteDoc(ByVal id As Long, ByVal idTrt As Long) As ActionResult
        Try
            log.Info(Session("Usr").ToString() + " :Suppression du fichier :" & id & " | Pour le traitement :" & idTrt)
            Dim util As Utilisateur = Session("Utilisateur")
            ' The filter only matches a file whose treatment belongs to the user's service, unless
            ' the user's IdRole is 3, which matches any service. With no match, fichier is
            ' Nothing. The next line then throws, the Catch block logs it and nothing is deleted.
            Dim fichier As Fichier = context.Fichier.FirstOrDefault(Function(x) x.Id = id AndAlso (x.Traitement.IdService = util.IdService OrElse util.IdRole = 3))
            ' The file on disk is deleted before the database row. If the row removal fails, the
            ' row remains but points to a file that no longer exists.
            System.IO.File.Delete(Server.MapPath(fichier.Path))
            context.Fichier.Remove(fichier)
            context.SaveChanges()
        Catch ex As Exception
            log.Fatal("Erreur lors de la suppression d'un document d'un traitement." & Environment.NewLine &
                      "Inner exception :" & Environment.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), ""), ex)
        End Try
        Return Me.RedirectToAction("Edit", "DisparitionDonnee", New With {.id = idTrt})
    End Function

    ''' <summary>
    ''' Redirects the browser to a stored document path rather than streaming the file.
    ''' </summary>
    Function OpenPDF(ByVal file As String) As ActionResult
        log.Info(Session("Usr").ToString() + " :Ouverture d'un fichier PDF :" & file)

        ' Url.IsLocalUrl accepts only application-relative or root-relative URLs, so an absolute
        ' URL to another host gets a 404 instead of a redirect.
        If String.IsNullOrEmpty(file) OrElse Not Url.IsLocalUrl(file) Then
            Return HttpNotFound()
        End If

        Return Redirect(file)
    End Function

    ''' <summary>
    ''' Returns path unchanged when no file exists there. Otherwise it tries "name (1).ext", "name
    ''' (2).ext" and so on in the same folder until a name is free. For example, if
    ''' "~/Fichier/X/a.pdf" and "~/Fichier/X/a (1).pdf" both exist, the result is "~/Fichier/X/a
    ''' (2).pdf".
    ''' </summary>
    Private Function GetAlternatePath(path As String) As String
        ' find file extension
        Dim fi As IO.FileInfo = New IO.FileInfo(path)
        ' Extension includes the leading dot, so it can be appended directly after the counter.
        Dim extension = fi.Extension

        ' find next available file name
        Dim pathWithoutExt = fi.Name.Substring(0, fi.Name.LastIndexOf("."))
        ' The name must contain a dot: for a name without one, LastIndexOf returns -1 and
        ' Substring throws.
        Dim newPath = path
        Dim count As Integer = 1
        While System.IO.File.Exists(Server.MapPath(newPath))
            ' Each candidate is rebuilt from the original path, so counters never pile up as in "a
            ' (1) (2).pdf". The base name is trimmed before the counter is added.
            newPath = path.Substring(0, path.LastIndexOf("/"c)) + "/" + pathWithoutExt.Trim() + " (" & count & ")" + extension
            count = count + 1
        End While

        Return newPath
    End Function

End Class
End Namespace
