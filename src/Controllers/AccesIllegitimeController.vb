Imports System.Data.Entity
Imports System.Web.Mvc
Imports System.IO
Imports log4net
Imports System.Reflection
Imports System.Web


Namespace Controllers
''' <summary>
''' Manages the illegitimate-access analysis attached to one Traitement. It displays the analysis,
''' creates it, and replaces it on edit. It also stores uploaded documents, deletes them, and opens
''' them. Each POST action decides what to do by checking, in a fixed order, which submit-button
''' parameter is non-empty, so the first filled button wins. Navigation buttons redirect to the
''' neighbouring step controllers, while the save button re-renders the current view. Files go under
''' ~/Fichier/&lt;Service.Libelle&gt;, renamed by GetAlternatePath if the name is taken, and each
''' one is recorded as a Fichier row. All reads and writes go through the single context field, so
''' entities loaded in an action are tracked and persisted by its SaveChanges calls.
''' </summary>
Public Class AccesIllegitimeController
    Inherits System.Web.Mvc.Controller
    ''' <summary>
    ''' Single context shared by all actions of this controller instance; entities fetched through
    ''' it are change-tracked, so setting properties on trt and calling SaveChanges is enough to
    ''' persist them.
    ''' </summary>
    Private context As New RegistreTraitementContext
    'Ajout logger log4net
    Public Shared ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    ''' <summary>
    ''' Used by Test to notify the encoding agent; the arguments passed are sender logon name,
    ''' recipient logon name, traitement name and a kind ("Modification" or "Validation").
    ''' </summary>
    Private email As New Notification

    ' GET: AccesIllegitime/Details/id du traitement
    Function Details(id As Integer) As ActionResult
        ' The traitement id is taken from route data, not from the id parameter, and converted to
        ' Long; it filters the per-traitement lists below.
        Dim idTrt As Long = RouteData.Values("Id")
        log.Info(Session("Usr").ToString & " :Navigation vers la page des accès illégitimes du traitement :" & idTrt)
        ' Only measures belonging to this traitement are offered, sorted by title.
        ViewBag.MesureTraitement = context.MesureTraitement.Where(Function(x) x.IdTraitement = idTrt).OrderBy(Function(x) x.Titre).ToList
        ViewBag.SourceMenace = context.SourceMenace.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.SourceRisque = context.SourceRisque.OrderBy(Function(x) x.Libelle).ToList
        ' Vraisemblance and Gravite are ordered by Id so the scales appear in key order rather
        ' than alphabetically.
        ViewBag.Vraisemblance = context.Vraisemblance.OrderBy(Function(x) x.Id).ToList
        ViewBag.Gravite = context.Gravite.OrderBy(Function(x) x.Id).ToList
        ' Documents already attached to the traitement, shown as the file list.
        ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = idTrt).ToList
        'Récupérer le traitement où Id =idTrt
        Dim traitement = context.Traitement.Where(Function(x) x.Id = idTrt).FirstOrDefault

        ' The model is the traitement's AccesIllegitime navigation property, which is Nothing when
        ' no analysis has been created yet.
        Return View(traitement.AccesIllegitime)
    End Function

    ' GO Back oR Next
    <HttpPost()>
    Function Test(id As Long, PrcpFond As String, Msrprevue As String, AccIll As String, ModNonDesi As String, DispDonn As String, Precedent As String, Suivant As String, retourAcc As String, Amodif As String, Valide As String, retourModif As String) As ActionResult
        ' The traitement name and entity are put in Session before any branch, so they are set
        ' even for pure navigation.
        Dim trt As Traitement = context.Traitement.Where(Function(x) x.Id = id).FirstOrDefault
        Session("TrtNom") = trt.Nom
        Session("Trt") = trt

        ' Buttons are tested in this order and the first non-empty one decides; this branch
        ' returns without saving anything.
        If Not String.IsNullOrEmpty(retourAcc) Then
            Return RedirectToAction("Index", "Traitement")

        ElseIf Not String.IsNullOrEmpty(retourModif) Then
            ' Marks the traitement invalid and to be modified. The recipient is the first
            ' Utilisateur whose DisplayName equals trt.AgentEncodeur.
            trt.IsValid = False
            trt.ToModify = True
            email.sendMail(Session("Utilisateur").LogonName.ToString(), context.Utilisateur.Where(Function(x) x.DisplayName = trt.AgentEncodeur).FirstOrDefault.LogonName.ToString(), trt.Nom.ToString(), "Modification")
            context.SaveChanges()
            Return RedirectToAction("Index", "Traitement")

        ElseIf Not String.IsNullOrEmpty(Amodif) Then

            ' Only the control flag of the current user's role is cleared: role Id 2 clears
            ' ToControlContact, role Id 3 clears ToControlDPD. Any other role changes no flag but
            ' still sets ToModify and sends the mail.
            Select Case CType(Session("Utilisateur"), Utilisateur).Role.Id
                Case 2 ' Contact
                    trt.ToControlContact = False
                Case 3 ' DPD
                    trt.ToControlDPD = False
            End Select

            email.sendMail(Session("Utilisateur").LogonName.ToString(), context.Utilisateur.Where(Function(x) x.DisplayName = trt.AgentEncodeur).FirstOrDefault.LogonName.ToString(), trt.Nom.ToString(), "Modification")
            trt.ToModify = True
            context.SaveChanges()
            Return RedirectToAction("Index", "Traitement")

        ElseIf Not String.IsNullOrEmpty(Valide) Then
            ' Validation is a two-step hand-off. Role 2 validating gives ToControlContact False
            ' and ToControlDPD True, passing the traitement to role 3. Role 3 validating then
            ' gives ToControlDPD False and IsValid True. Other roles only send the mail and save.
            Select Case CType(Session("Utilisateur"), Utilisateur).Role.Id
                Case 2 ' Contact
                    trt.ToControlContact = False
                    trt.ToControlDPD = True
                Case 3 ' DPD
                    trt.ToControlDPD = False
                    trt.IsValid = True
            End Select

            email.sendMail(Session("Utilisateur").LogonName.ToString(), context.Utilisateur.Where(Function(x) x.DisplayName = trt.AgentEncodeur).FirstOrDefault.LogonName.ToString(), trt.Nom.ToString(), "Validation")
            context.SaveChanges()

            Return RedirectToAction("Index", "Traitement")

        Else
            ' Pure navigation with no save: each button maps to the Details page of a step.
            ' Msrprevue and Precedent both lead to MesureTraitement, and ModNonDesi and Suivant
            ' both lead to ModificationNonDesiree. With no button at all, the user lands on
            ' DisparitionDonnee.
            If Not String.IsNullOrEmpty(Msrprevue) Then
                Return RedirectToAction("Details", "MesureTraitement", New With {.id = id})
            ElseIf Not String.IsNullOrEmpty(AccIll) Then
                Return RedirectToAction("Details", "AccesIllegitime", New With {.id = id})
            ElseIf Not String.IsNullOrEmpty(ModNonDesi) Then
                Return RedirectToAction("Details", "ModificationNonDesiree", New With {.id = id})
            ElseIf Not String.IsNullOrEmpty(DispDonn) Then
                Return RedirectToAction("Details", "DisparitionDonnee", New With {.id = id})
            ElseIf Not String.IsNullOrEmpty(Precedent) Then
                Return RedirectToAction("Details", "MesureTraitement", New With {.id = id})
            ElseIf Not String.IsNullOrEmpty(Suivant) Then
                Return RedirectToAction("Details", "ModificationNonDesiree", New With {.id = id})
            ElseIf Not String.IsNullOrEmpty(PrcpFond) Then
                Return RedirectToAction("Details", "Traitement", New With {.id = id})
            Else
                Return RedirectToAction("Details", "DisparitionDonnee", New With {.id = id})
            End If
        End If
    End Function

    ' GET: AccesIllegitime/Create/Id Traitement
    Function Create() As ActionResult
        ' Same lookup lists as Details, but the view gets no model because nothing exists yet.
        Dim idTrt As Long = RouteData.Values("id")
        log.Info(Session("Usr").ToString & " :navigation vers la page en création d'un accès illégitime. Traitement :" & idTrt)
        ViewBag.MesureTraitement = context.MesureTraitement.Where(Function(x) x.IdTraitement = idTrt).OrderBy(Function(x) x.Titre).ToList
        ViewBag.SourceMenace = context.SourceMenace.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.SourceRisque = context.SourceRisque.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.Vraisemblance = context.Vraisemblance.OrderBy(Function(x) x.Id).ToList
        ViewBag.Gravite = context.Gravite.OrderBy(Function(x) x.Id).ToList
        ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = idTrt).ToList
        Return View()
    End Function

    ' GO BACK or NEXT
    <HttpPost()>
    Function Create(srcMenace() As Long, srcRisque() As Long, msrRisque() As Long, idGravite As Long, idVraisemblance As Long, PrcpFond As String, MsrPrevue As String, AccIll As String, ModNonDesi As String, DispDonn As String, Precedent As String, Suivant As String, Sauvegarder As String, uploadFile As String, openPDF As String, ByVal file As HttpPostedFileBase, collection As FormCollection) As ActionResult
        ' Any exception in the whole action is logged and answered by re-rendering the empty
        ' create form.
        Try
            Dim idTrt As Long = RouteData.Values("id")
            log.Info(Session("Usr").ToString & " :Création d'un nouvel accès illégitime au données. Traitement :" & idTrt)
            Dim trt As Traitement = context.Traitement.Where(Function(x) x.Id = idTrt).FirstOrDefault
            ' The new analysis takes its Gravite and Vraisemblance as foreign-key ids posted by
            ' the form.
            Dim nAc As New AccesIllegitime
            nAc.IdGravite = idGravite
            nAc.IdVraisemblance = idVraisemblance

            ' An id array is Nothing when no box of that group was posted; the loop is then
            ' skipped and the collection stays empty. Each id is resolved by its own query.
            If Not srcMenace Is Nothing Then
                For Each elem In srcMenace
                    nAc.SourceMenace.Add(context.SourceMenace.Where(Function(x) x.Id = elem).FirstOrDefault)
                Next
            End If
            If Not srcRisque Is Nothing Then
                For Each elem In srcRisque
                    nAc.SourceRisque.Add(context.SourceRisque.Where(Function(x) x.Id = elem).FirstOrDefault)
                Next
            End If
            If Not msrRisque Is Nothing Then
                For Each elem In msrRisque
                    nAc.MesureTraitement.Add(context.MesureTraitement.Where(Function(x) x.Id = elem).FirstOrDefault)
                Next
            End If

            ' Assigning the navigation property links the new row to the traitement. The
            ' SaveChanges that follows inserts it before any button is handled, so every branch
            ' below works on a saved analysis.
            trt.AccesIllegitime = nAc

            context.SaveChanges()
            ' The upload button is checked first. The file is stored only if one was posted and
            ' Fichier.EstAutorise accepts its name; either way the user goes to Edit, since the
            ' analysis now exists.
            If Not String.IsNullOrEmpty(uploadFile) Then
                If file Is Nothing = False AndAlso Fichier.EstAutorise(file.FileName) Then
                    Dim stringPath As String = ""
                    ' GetFileName drops any client-side directory part of the posted name.
                    Dim filename As String = Path.GetFileName(file.FileName)
                    ' One folder per service label, created on first upload.
                    If Not System.IO.Directory.Exists(Server.MapPath("~/Fichier/" & trt.Service.Libelle)) Then
                        Directory.CreateDirectory(Server.MapPath("~/Fichier/" & trt.Service.Libelle))
                    End If
                    ' GetAlternatePath returns a virtual path that no existing file uses. The
                    ' stored name is read back from it, so Nom matches the disk: for example,
                    ' "note.pdf" becomes "note (1).pdf" when "note.pdf" is taken.
                    stringPath = GetAlternatePath("~/Fichier/" & trt.Service.Libelle & "/" & filename)
                    filename = stringPath.Substring(stringPath.LastIndexOf("/") + 1)
                    ' The file is written to disk first, then its Fichier row is added and saved
                    ' by a second SaveChanges.
                    file.SaveAs(Server.MapPath(stringPath))
                    ' ajouter un enregistrement d'un document uploadé
                    trt.Fichier.Add(New Fichier With
                    {
                       .IdTraitement = trt.Id, .Path = stringPath, .Nom = filename
                    })
                    context.SaveChanges()
                    ' Message carried in Session to the page reached by the redirect.
                    Session("uploadSuccess") = "Fichier uploadé avec succès"
                End If

                Return RedirectToAction("Edit", "AccesIllegitime", New With {.id = trt.Id})
            ElseIf Not String.IsNullOrEmpty(Sauvegarder) Then
                ViewBag.MesureTraitement = context.MesureTraitement.Where(Function(x) x.IdTraitement = idTrt).OrderBy(Function(x) x.Titre).ToList
                ViewBag.SourceMenace = context.SourceMenace.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.SourceRisque = context.SourceRisque.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.Vraisemblance = context.Vraisemblance.OrderBy(Function(x) x.Id).ToList
                ViewBag.Gravite = context.Gravite.OrderBy(Function(x) x.Id).ToList
                ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = idTrt).ToList

                Return View(trt.AccesIllegitime)
            ElseIf Not String.IsNullOrEmpty(PrcpFond) Then
                ' Earlier steps open in Edit mode, while later steps (ModificationNonDesiree,
                ' DisparitionDonnee) open in Create mode; the fallback is the next step's Create
                ' page.
                Return RedirectToAction("Edit", "Traitement", New With {.id = trt.Id})
            ElseIf Not String.IsNullOrEmpty(MsrPrevue) Then
                Return RedirectToAction("Edit", "MesureTraitement", New With {.id = trt.Id})
            ElseIf Not String.IsNullOrEmpty(AccIll) Then
                Return RedirectToAction("Edit", "AccesIllegitime", New With {.id = trt.Id})
            ElseIf Not String.IsNullOrEmpty(ModNonDesi) Then
                Return RedirectToAction("Create", "ModificationNonDesiree", New With {.id = trt.Id})
            ElseIf Not String.IsNullOrEmpty(DispDonn) Then
                Return RedirectToAction("Create", "DisparitionDonnee", New With {.id = trt.Id})
            ElseIf Not String.IsNullOrEmpty(Precedent) Then
                Return RedirectToAction("Edit", "MesureTraitement", New With {.id = trt.Id})
            ElseIf Not String.IsNullOrEmpty(Suivant) Then
                Return RedirectToAction("Create", "ModificationNonDesiree", New With {.id = trt.Id})
            Else
                Return RedirectToAction("Create", "ModificationNonDesiree", New With {.id = trt.Id})
            End If

        Catch ex As Exception
            ' The id is read again because the Try block's variable is not in scope here. If the
            ' failure happened after the first SaveChanges, the analysis is already stored even
            ' though the create view is shown.
            Dim idTrt As Long = RouteData.Values("id")
            log.Fatal("Erreur lors de la création d'un accès illégitime aux données. Traitement :" & idTrt, ex)
            ViewBag.MesureTraitement = context.MesureTraitement.Where(Function(x) x.IdTraitement = idTrt).OrderBy(Function(x) x.Titre).ToList
            ViewBag.SourceMenace = context.SourceMenace.OrderBy(Function(x) x.Libelle).ToList
            ViewBag.SourceRisque = context.SourceRisque.OrderBy(Function(x) x.Libelle).ToList
            ViewBag.Vraisemblance = context.Vraisemblance.OrderBy(Function(x) x.Id).ToList
            ViewBag.Gravite = context.Gravite.OrderBy(Function(x) x.Id).ToList
            ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = idTrt).ToList
            Return View()
        End Try
    End Function

    ' GET: AccesIllegitime/Edit/id accès illégitime
    Function Edit(id As Integer) As ActionResult
        'Récupérer le traitement où Id =id
        log.Info(Session("Usr").ToString & " :Navigation vers la page édition d'un accès illégitime aux données. Traitement :" & id)
        ' Lookup lists are filtered by the route value "id", while the traitement below is found
        ' through the id parameter.
        Dim idTrt As Long = RouteData.Values("id")
        ViewBag.MesureTraitement = context.MesureTraitement.Where(Function(x) x.IdTraitement = idTrt).OrderBy(Function(x) x.Titre).ToList
        ViewBag.SourceMenace = context.SourceMenace.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.SourceRisque = context.SourceRisque.OrderBy(Function(x) x.Libelle).ToList
        ViewBag.Vraisemblance = context.Vraisemblance.OrderBy(Function(x) x.Id).ToList
        ViewBag.Gravite = context.Gravite.OrderBy(Function(x) x.Id).ToList
        ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = idTrt).ToList

        ' The model is the traitement's current analysis, so the form can be pre-filled.
        Dim trt = context.Traitement.Where(Function(x) x.Id = id).FirstOrDefault

        Return View(trt.AccesIllegitime)
    End Function

    ' Delete Doc
    Function DeleteDoc(id As Long, idTrt As Long) As ActionResult
        ' Any failure, including a missing document, is logged, and the redirect below still
        ' happens.
        Try
            log.Info(Session("Usr").ToString & " :Suppression du fichier :" & id & " | Pour le traitement :" & idTrt)
            Dim util As Utilisateur = Session("Utilisateur")
            ' A document matches only if its traitement belongs to the user's service, or the user
            ' has IdRole 3. Otherwise doc is Nothing, reading doc.Path throws, and nothing is
            ' deleted.
            Dim doc = context.Fichier.Where(Function(x) x.Id = id AndAlso (x.Traitement.IdService = util.IdService OrElse util.IdRole = 3)).FirstOrDefault
            ' The physical file is removed through its mapped virtual path before the row is
            ' removed and saved.
            System.IO.File.Delete(Server.MapPath(doc.Path))
            context.Fichier.Remove(doc)
            context.SaveChanges()
        Catch ex As Exception
            log.Fatal("Erreur lors de la suppression d'un document d'un traitement." + Environment.NewLine + "Inner exception :" + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, ""), ex)
        End Try

        ' Returns to the edit page of the traitement passed in, whether or not the deletion
        ' succeeded.
        Return RedirectToAction("Edit", "AccesIllegitime", New With {.id = idTrt})
    End Function

    'Forcer l'ouverture d'un fichier PDF dans une nouvelle fenetre
    Function OpenPDF(ByVal file As String) As ActionResult
        log.Info(Session("Usr").ToString & " :Ouverture d'un fichier PDF :" & file)
        ' Only non-empty local URLs are accepted, so the redirect cannot send the browser to
        ' another host; anything else gives 404.
        If String.IsNullOrEmpty(file) OrElse Not Url.IsLocalUrl(file) Then
            Return HttpNotFound()
        End If
        Return Redirect(file)
    End Function

    ''' <summary>
    ''' Finds a free virtual path by inserting " (n)" before the extension, with n counting up from
    ''' 1, until no file exists at the mapped physical path. For example, if "~/Fichier/X/a.pdf" and
    ''' "~/Fichier/X/a (1).pdf" exist, it returns "~/Fichier/X/a (2).pdf".
    ''' </summary>
    Private Function GetAlternatePath(ByVal path As String) As String
        'Déclaration variables
        Dim index As Integer
        Dim alternatePath As String
        Dim extension As String
        Dim newFilename As String
        'Récupérer l'extension et le nom du fichier
        Dim fileinfo As New FileInfo(path)
        ' FileInfo is only used here to split the name from its extension.
        extension = fileinfo.Extension
        ' The base name is everything before the last dot, so "rapport.v2.pdf" gives "rapport.v2".
        newFilename = fileinfo.Name.Substring(0, fileinfo.Name.LastIndexOf("."))
        alternatePath = path
        index = 1

        While System.IO.File.Exists(Server.MapPath(alternatePath))
            ' Each candidate is rebuilt from the original path, not the previous candidate, so
            ' suffixes never pile up as "a (1) (2)".
            alternatePath = path.Substring(0, path.LastIndexOf("/"c)) & "/" & newFilename.Trim & " (" & index & ")" & extension
            index += 1
        End While

        Return alternatePath
    End Function

    ' Post: AccesIllegitime/Edit/id accès illégitime
    <HttpPost()>
    Function Edit(id As Integer, srcMenace() As Long, srcRisque() As Long, msrRisque() As Long, idGravite As Long, idVraisemblance As Long, PrcpFond As String, MsrPrevue As String, AccIll As String, ModNonDesi As String, DispDonn As String, Precedent As String, Suivant As String, Sauvegarder As String, uploadFile As String, openPDF As String, ByVal file As HttpPostedFileBase, collection As FormCollection) As ActionResult

        ' The outer Try only catches what escapes the inner block, such as BeginTransaction
        ' failing; it returns an empty view without lookup lists.
        Try
            ' The deletion saved below runs inside this transaction, so if building or saving the
            ' new analysis fails, disposing without Commit rolls the old analysis back.
            Dim transaction = context.Database.BeginTransaction() ' l'ancienne analyse n'est effacée qu'avec l'enregistrement de la nouvelle
            Try
                Dim idTrt As Long = RouteData.Values("id")
                log.Info(Session("Usr").ToString & " :Edition des accès illégitimes aux données pour le traitement :" & idTrt)

                Dim trt = context.Traitement.Where(Function(x) x.Id = idTrt).FirstOrDefault
                '--- Réinitialiser l'accès illégitime
                If Not trt.AccesIllegitime Is Nothing Then

                    ' The related collections are cleared before the row is removed, so their
                    ' links go away with it.
                    If Not trt.AccesIllegitime.SourceMenace Is Nothing Then trt.AccesIllegitime.SourceMenace.Clear()
                    If Not trt.AccesIllegitime.SourceRisque Is Nothing Then trt.AccesIllegitime.SourceRisque.Clear()
                    If Not trt.AccesIllegitime.MesureTraitement Is Nothing Then trt.AccesIllegitime.MesureTraitement.Clear()

                    context.AccesIllegitime.Remove(trt.AccesIllegitime)
                    ' Clearing the foreign key keeps the traitement from pointing at the removed
                    ' row when SaveChanges runs.
                    trt.IdAccesIll = Nothing
                    context.SaveChanges()
                End If

                'Enregistrer les modifications
                Dim aI As New AccesIllegitime
                ' The replacement analysis is rebuilt from the posted values exactly as Create
                ' does.
                aI.IdGravite = idGravite
                aI.IdVraisemblance = idVraisemblance

                If Not srcMenace Is Nothing Then
                    For Each elem In srcMenace
                        aI.SourceMenace.Add(context.SourceMenace.Where(Function(x) x.Id = elem).FirstOrDefault)
                    Next
                End If
                If Not srcRisque Is Nothing Then
                    For Each elem In srcRisque
                        aI.SourceRisque.Add(context.SourceRisque.Where(Function(x) x.Id = elem).FirstOrDefault)
                    Next
                End If
                If Not msrRisque Is Nothing Then
                    For Each elem In msrRisque
                        aI.MesureTraitement.Add(context.MesureTraitement.Where(Function(x) x.Id = elem).FirstOrDefault)
                    Next
                End If

                trt.AccesIllegitime = aI

                context.SaveChanges()
                ' Commit happens before the upload and navigation, so a later file error cannot
                ' undo the saved analysis.
                transaction.Commit()
                transaction.Dispose()
                ' Same upload handling as Create, with the uploaded document added to the
                ' traitement.
                If Not String.IsNullOrEmpty(uploadFile) Then
                    If file Is Nothing = False AndAlso Fichier.EstAutorise(file.FileName) Then
                        Dim stringPath As String = ""
                        Dim filename As String = Path.GetFileName(file.FileName)
                        If Not System.IO.Directory.Exists(Server.MapPath("~/Fichier/" & trt.Service.Libelle)) Then
                            Directory.CreateDirectory(Server.MapPath("~/Fichier/" & trt.Service.Libelle))
                        End If
                        stringPath = GetAlternatePath("~/Fichier/" & trt.Service.Libelle & "/" & filename)
                        filename = stringPath.Substring(stringPath.LastIndexOf("/") + 1)
                        file.SaveAs(Server.MapPath(stringPath))
                        ' ajouter un enregistrement d'un document uploadé
                        trt.Fichier.Add(New Fichier With
                        {
                           .IdTraitement = trt.Id, .Path = stringPath, .Nom = filename
                        })
                        context.SaveChanges()
                        Session("uploadSuccess") = "Fichier uploadé avec succès"
                    End If

                    Return RedirectToAction("Edit", "AccesIllegitime", New With {.id = trt.Id})

                ElseIf Not String.IsNullOrEmpty(Sauvegarder) Then
                    ViewBag.MesureTraitement = context.MesureTraitement.Where(Function(x) x.IdTraitement = idTrt).OrderBy(Function(x) x.Titre).ToList
                    ViewBag.SourceMenace = context.SourceMenace.OrderBy(Function(x) x.Libelle).ToList
                    ViewBag.SourceRisque = context.SourceRisque.OrderBy(Function(x) x.Libelle).ToList
                    ViewBag.Vraisemblance = context.Vraisemblance.OrderBy(Function(x) x.Id).ToList
                    ViewBag.Gravite = context.Gravite.OrderBy(Function(x) x.Id).ToList
                    ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = idTrt).ToList

                    Return View(trt.AccesIllegitime)

                ElseIf Not String.IsNullOrEmpty(PrcpFond) Then
                    ' Unlike Create, every step here opens in Edit mode, since the traitement is
                    ' being revised; the fallback is ModificationNonDesiree.
                    Return RedirectToAction("Edit", "Traitement", New With {.id = trt.Id})
                ElseIf Not String.IsNullOrEmpty(MsrPrevue) Then
                    Return RedirectToAction("Edit", "MesureTraitement", New With {.id = trt.Id})
                ElseIf Not String.IsNullOrEmpty(AccIll) Then
                    Return RedirectToAction("Edit", "AccesIllegitime", New With {.id = trt.Id})
                ElseIf Not String.IsNullOrEmpty(ModNonDesi) Then
                    Return RedirectToAction("Edit", "ModificationNonDesiree", New With {.id = trt.Id})
                ElseIf Not String.IsNullOrEmpty(DispDonn) Then
                    Return RedirectToAction("Edit", "DisparitionDonnee", New With {.id = trt.Id})
                ElseIf Not String.IsNullOrEmpty(Precedent) Then
                    Return RedirectToAction("Edit", "MesureTraitement", New With {.id = trt.Id})
                ElseIf Not String.IsNullOrEmpty(Suivant) Then
                    Return RedirectToAction("Edit", "ModificationNonDesiree", New With {.id = trt.Id})
                Else
                    Return RedirectToAction("Edit", "ModificationNonDesiree", New With {.id = trt.Id})
                End If

            Catch ex As Exception
                ' Disposing an uncommitted transaction rolls back the removal of the old analysis.
                ' The form is then re-rendered with its lists but no model.
                transaction.Dispose()
                Dim idTrt As Long = RouteData.Values("id")

                log.Fatal("Erreur lors de l'édition des accès illégitimes aux données pour le traitement :" & idTrt & Environment.NewLine & "Inner exception :" + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, ""), ex)

                ViewBag.MesureTraitement = context.MesureTraitement.Where(Function(x) x.IdTraitement = idTrt).OrderBy(Function(x) x.Titre).ToList
                ViewBag.SourceMenace = context.SourceMenace.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.SourceRisque = context.SourceRisque.OrderBy(Function(x) x.Libelle).ToList
                ViewBag.Vraisemblance = context.Vraisemblance.OrderBy(Function(x) x.Id).ToList
                ViewBag.Gravite = context.Gravite.OrderBy(Function(x) x.Id).ToList
                ViewBag.ListeFichier = context.Fichier.Where(Function(x) x.IdTraitement = idTrt).ToList
                Return View()
            End Try
        Catch
            Return View()
        End Try

    End Function
End Class
End Namespace
