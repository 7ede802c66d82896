Imports System.Web.Mvc
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop
Imports System.Data.Entity
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports System.IO

Namespace Controllers
''' <summary>
''' Builds one downloadable PDF register from Traitement records. Export picks the records according
''' to the user's role and the button that was pressed, and Print and its helpers draw them through
''' the shared document, _page and gfx fields.
''' </summary>
Public Class ExportPDFController
    Inherits System.Web.Mvc.Controller

    Private document As PdfDocument = Nothing
    Private _page As PdfPage = Nothing
    ''' <summary>
    ''' Body font for every plain line; GetCenterPosition also measures with it, whichever font the
    ''' centred text is drawn in.
    ''' </summary>
    Private font As XFont = New XFont("Verdana", 12, XFontStyle.Regular)
    ''' <summary>
    ''' Underlined variant used by ImprimeTitre and by the headings of free-text blocks and attached
    ''' text files.
    ''' </summary>
    Private fontSouligne As XFont = New XFont("Verdana", 12, XFontStyle.Underline)
    Private gfx As XGraphics = Nothing
    Public Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Single Entity Framework context for the controller; all queries, and the navigation
    ''' properties Print reads such as Service, MesureTraitement and Fichier, go through it.
    ''' </summary>
    Dim context As New RegistreTraitementContext

    ''' <summary>
    ''' Fills the page with every service sorted by Libelle and the active Traitement of the first
    ''' service in that order, oldest DateCrea first. Session("Usr") must be set and at least one
    ''' Service row must exist, otherwise ToString or the (0) index throws.
    ''' </summary>
    Function Index() As ActionResult
        log.Info(Session("Usr").ToString() + " :Navigation vers la page d'export PDF.")
        ViewBag.Service = context.Service.OrderBy(Function(x) x.Libelle).ToList()
        Dim selectedService = context.Service.OrderBy(Function(x) x.Libelle).ToList()(0)
        ViewBag.TraitementServices = context.Traitement.Where(Function(x) x.IdService = selectedService.Id AndAlso x.IsActif).OrderBy(Function(x) x.DateCrea).ToList()
        Return View()
    End Function

    ''' <summary>
    ''' The branch is chosen by the first non-empty value among ExportAll, ExportAllByService,
    ''' ExportOneTrt, ExportBetweenDate and action, in that order. In the export branches, tous =
    ''' True keeps every active record, while False also requires IsValid. When Print runs, it
    ''' writes the PDF to Response; in all other cases the Index view is rebuilt.
    ''' </summary>
    Function Export(ByVal tous As Boolean, ByVal idService As Long, ByVal action As String, ByVal ListeService As String, ByVal ListeTrt As Nullable(Of Long), ByVal dateDebut As String, ByVal dateFin As String, ExportAll As String, ExportAllByService As String, ExportOneTrt As String, ExportBetweenDate As String) As ActionResult


        Dim _lstTrt As List(Of Traitement) = Nothing
        ' The logged-in user from the session; every export branch reads its Role, IdService or
        ' IdRole, so this entry must be present.
        Dim currentUsr = CType(Session("Utilisateur"), Utilisateur)

        log.Info(Session("Usr").ToString() + " :")

        ' Example: a "dpd" user with tous = False gets every active and valid record of all
        ' services, ordered by IdService so each service's records stay together.
        If Not String.IsNullOrEmpty(ExportAll) Then
            document = New PdfDocument
            document.Info.Title = "Registre des Traitements"
            ' The role is recognised by its label, lowercased first so "DPD" or "Dpd" also match;
            ' every other role is limited to its own service.
            If currentUsr.Role.Libelle.ToLower().Equals("dpd") Then
                If tous = True Then
                    log.Info(Session("Usr").ToString() + " :Export de tout les traitements.")
                    _lstTrt = context.Traitement.Where(Function(x) x.IsActif).OrderBy(Function(x) x.IdService).ToList()
                Else
                    log.Info(Session("Usr").ToString() + " :Export des traitements actifs et valide.")
                    _lstTrt = (From trt In context.Traitement
                              Where trt.IsActif AndAlso trt.IsValid
                              Order By trt.IdService
                              Select trt).ToList()
                End If
            Else
                If tous = True Then
                    log.Info(Session("Usr").ToString() + " :Export de tout les traitement du service de " + currentUsr.DisplayName + " | service id :" + currentUsr.Service.Libelle)
                    ' This query has no Order By, so records come out in whatever order the
                    ' database returns them.
                    _lstTrt = context.Traitement.Where(Function(x) x.IdService = currentUsr.IdService AndAlso x.IsActif).ToList()
                Else
                    log.Info(Session("Usr").ToString() + " :Export des traitements actifs et valides du service de " + currentUsr.DisplayName + " | service :" + currentUsr.Service.Libelle)
                    _lstTrt = (From trt In context.Traitement
                              Where trt.IsActif AndAlso trt.IsValid AndAlso trt.IdService = currentUsr.IdService
                              Order By trt.IdService
                              Select trt).ToList()
                End If
            End If

            ' Only a null check is made here, so an empty list still calls Print and produces a
            ' PDF holding just the cover page; the other branches skip Print when nothing matched.
            If _lstTrt IsNot Nothing Then Print(_lstTrt)

        ElseIf Not String.IsNullOrEmpty(ExportAllByService) Then
            document = New PdfDocument
            document.Info.Title = "Registre des Traitements"
            ' Only a "dpd" user exports the service given by idService; other users always get
            ' their own IdService, whatever idService was posted. Both cases sort by Nom.
            If currentUsr.Role.Libelle.ToLower().Equals("dpd") Then
                If tous = True Then
                    log.Info(Session("Usr").ToString() + " :exportation de l'ensemble des traitement du service :" + currentUsr.Service.Libelle)
                    _lstTrt = (From trt In context.Traitement
                              Where trt.IsActif AndAlso trt.IdService = idService
                              Order By trt.Nom
                              Select trt).ToList()
                Else
                    log.Info(Session("Usr").ToString() + " :Export de l'ensemble des traitements valide du service " + currentUsr.Service.Libelle)
                    _lstTrt = (From trt In context.Traitement
                              Where trt.IsActif AndAlso trt.IsValid AndAlso trt.IdService = idService
                              Order By trt.Nom
                              Select trt).ToList()
                End If
            Else
                If tous = True Then
                    log.Info(Session("Usr").ToString() + " :Export de l'ensemble des traitements du service :" + currentUsr.Service.Libelle)
                    _lstTrt = (From trt In context.Traitement
                              Where trt.IsActif AndAlso trt.IdService = currentUsr.IdService
                              Order By trt.Nom
                              Select trt).ToList()
                Else
                    log.Info(Session("Usr").ToString() + " :Export de l'ensemble des traitements valide du service :" + currentUsr.Service.Libelle)
                    _lstTrt = (From trt In context.Traitement
                              Where trt.IsActif AndAlso trt.IsValid AndAlso trt.IdService = currentUsr.IdService
                              Order By trt.Nom
                              Select trt).ToList()
                End If

            End If

            ' When nothing matched, no PDF is produced and the method falls through to the Index
            ' view.
            If _lstTrt IsNot Nothing AndAlso _lstTrt.Count > 0 Then Print(_lstTrt)
        ElseIf Not String.IsNullOrEmpty(ExportOneTrt) Then

            ' Looks up the single active record whose Id equals ListeTrt and which belongs to the
            ' user's service, unless the user's IdRole is 3, which lifts the service restriction.
            ' A Nothing ListeTrt matches no row.
            Dim trt = context.Traitement.FirstOrDefault(Function(x) x.Id = ListeTrt AndAlso x.IsActif AndAlso (x.IdService = currentUsr.IdService OrElse currentUsr.IdRole = 3))

            ' Logs an empty name when the record was not found or not allowed; nothing is exported
            ' in that case.
            log.Info(Session("Usr").ToString() + " :Export du traitement :" + If(trt IsNot Nothing, trt.Nom, String.Empty))

            If trt IsNot Nothing Then
                _lstTrt = New List(Of Traitement)
                document = New PdfDocument
                document.Info.Title = "Registre des Traitements"
                _lstTrt.Add(trt)
                Print(_lstTrt)
            End If
        ElseIf Not String.IsNullOrEmpty(ExportBetweenDate) Then
            log.Info(Session("Usr").ToString() + " :Export des traitements entre deux dates. Date de départ :" + dateDebut + " | date de fin :" + dateFin)

            ' When this check fails, no document is created and the Index view is returned.
            If dateFin >= dateDebut Then
                ' The upper bound is the day after dateFin, and the filter below is strictly less
                ' than it. If dateFin is a date at midnight, a record created at 18:30 on that day
                ' is still before next midnight and is included.
                Dim finJour = CDate(dateFin).AddDays(1)

                document = New PdfDocument
                document.Info.Title = "Registre des Traitements"
                If currentUsr.Role.Libelle.ToLower().Equals("dpd") Then
                    If tous = True Then
                        _lstTrt = (From trt In context.Traitement
                                  Where trt.IsActif AndAlso trt.DateCrea >= dateDebut AndAlso trt.DateCrea < finJour
                                  Order By trt.IdService
                                  Select trt).ToList()
                    Else
                        _lstTrt = (From trt In context.Traitement
                                  Where trt.IsActif AndAlso trt.IsValid AndAlso trt.DateCrea >= dateDebut AndAlso trt.DateCrea < finJour
                                  Order By trt.IdService
                                  Select trt).ToList()
                    End If
                Else
                    If tous = True Then
                        _lstTrt = (From trt In context.Traitement
                                  Where trt.IsActif AndAlso trt.DateCrea >= dateDebut AndAlso trt.DateCrea < finJour AndAlso trt.IdService = currentUsr.IdService
                                  Order By trt.IdService).ToList()
                    Else
                        _lstTrt = (From trt In context.Traitement
                                  Where trt.IsActif AndAlso trt.IsValid AndAlso trt.DateCrea >= dateDebut AndAlso trt.DateCrea < finJour AndAlso trt.IdService = currentUsr.IdService
                                  Order By trt.IdService).ToList()
                    End If
                End If

                ' Print runs only when at least one record falls in the range.
                If _lstTrt.Count > 0 Then
                    Print(_lstTrt)
                End If

            End If

        ElseIf Not String.IsNullOrEmpty(action) Then
            ' Reloads Index for the service chosen in ListeService without exporting anything,
            ' exactly as RemplitListeTraitementService does, except that the id arrives here as a
            ' string.
            ViewBag.Service = context.Service.OrderBy(Function(x) x.Libelle).ToList()
            ViewBag.TraitementServices = context.Traitement.Where(Function(x) x.IdService = ListeService AndAlso x.IsActif).OrderBy(Function(x) x.DateCrea).ToList()
            ViewBag.SelectedService = context.Service.FirstOrDefault(Function(x) x.Id = ListeService).Libelle
            Return View("Index")
        End If

        ' Reached after any export branch, or when no button field was set: the view data is
        ' rebuilt for the first service by Libelle, as in Index.
        ViewBag.Service = context.Service.OrderBy(Function(x) x.Libelle).ToList()
        Dim selectedService = context.Service.OrderBy(Function(x) x.Libelle).ToList()(0)
        ViewBag.TraitementServices = context.Traitement.Where(Function(x) x.IdService = selectedService.Id AndAlso x.IsActif).OrderBy(Function(x) x.DateCrea).ToList()

        Return View("Index")

    End Function
    ''' <summary>
    ''' Refreshes the Index view for the service the user picked: its active records, oldest first,
    ''' plus its label in ViewBag.SelectedService.
    ''' </summary>
    Function RemplitListeTraitementService(ByVal ListeService As Long) As ActionResult
        ViewBag.Service = context.Service.OrderBy(Function(x) x.Libelle).ToList()
        ViewBag.TraitementServices = context.Traitement.Where(Function(x) x.IdService = ListeService AndAlso x.IsActif).OrderBy(Function(x) x.DateCrea).ToList()
        ViewBag.SelectedService = context.Service.FirstOrDefault(Function(x) x.Id = ListeService).Libelle
        Return View("Index")
    End Function

    ''' <summary>
    ''' Returns the x coordinate that centres titre on the current page, measured with the regular
    ''' 12-point font. Example: a page 595 points wide and a text 195 points wide give (595 - 195) /
    ''' 2 = 200. An empty title returns 0, the left edge. gfx and _page must already be set.
    ''' </summary>
    Private Function GetCenterPosition(ByVal titre As String) As Double
        If Not String.IsNullOrEmpty(titre) Then
            Return (_page.Width.Point - gfx.MeasureString(titre, font).Width) / 2
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Draws one line per label of the collection named by glossAppl: "dcp" for
    ''' DonneeCaracterePersonnel, "dcs" for DonneeCaractereSensible, "sdd" for SupportDonnee; any
    ''' other code draws nothing. Each line checks for a page break first, then y grows by 20 and
    ''' comes back ByRef. Example: y = 100 with three items draws at 100, 120 and 140 and returns
    ''' 160.
    ''' </summary>
    Private Sub ImprimeElementGlossaire(ByVal currentTrt As Traitement, ByVal glossAppl As String, ByVal x As Integer, ByRef y As Integer)
        Dim currentLibellText As String = String.Empty
        Select Case glossAppl
            Case "dcp"
                If currentTrt.DonneeCaracterePersonnel IsNot Nothing Then
                    For Each dcp In currentTrt.DonneeCaracterePersonnel
                        currentLibellText = dcp.Libelle
                        NewPage(y)
                        gfx.DrawString(currentLibellText, font, XBrushes.Black, x, y)
                        y += 20
                    Next
                End If
            Case "dcs"
                If currentTrt.DonneeCaractereSensible IsNot Nothing Then
                    For Each dcs In currentTrt.DonneeCaractereSensible
                        currentLibellText = dcs.Libelle
                        NewPage(y)
                        gfx.DrawString(currentLibellText, font, XBrushes.Black, x, y)
                        y += 20
                    Next
                End If
            Case "sdd"
                If currentTrt.SupportDonnee IsNot Nothing Then
                    For Each sd In currentTrt.SupportDonnee
                        currentLibellText = sd.Libelle
                        NewPage(y)
                        gfx.DrawString(currentLibellText, font, XBrushes.Black, x, y)
                        y += 20
                    Next
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Same line-per-label pattern for an AccesIllegitime: "sdm" prints its SourceMenace labels and
    ''' "sdr" its SourceRisque labels, each preceded by a NewPage check.
    ''' </summary>
    Private Sub ImprimeAccesIllegitime(ByVal accessIllegitime As AccesIllegitime, ByVal type As String, ByVal x As Integer, ByRef y As Integer)
        Dim currentLibellText As String = String.Empty
        Select Case type
            Case "sdm"
                If accessIllegitime.SourceMenace IsNot Nothing Then
                    For Each mnc In accessIllegitime.SourceMenace
                        currentLibellText = mnc.Libelle
                        NewPage(y)
                        gfx.DrawString(currentLibellText, font, XBrushes.Black, x, y)
                        y += 20
                    Next
                End If
            Case "sdr"
                If accessIllegitime.SourceRisque IsNot Nothing Then
                    For Each rsq In accessIllegitime.SourceRisque
                        currentLibellText = rsq.Libelle
                        NewPage(y)
                        gfx.DrawString(currentLibellText, font, XBrushes.Black, x, y)
                        y += 20
                    Next
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Same "sdm"/"sdr" line-per-label pattern as ImprimeAccesIllegitime, applied to a
    ''' ModificationNonDesiree.
    ''' </summary>
    Private Sub ImprimeModificationNonDesiree(ByVal modifNonDesire As ModificationNonDesiree, ByVal type As String, ByVal x As Integer, ByRef y As Integer)
        Dim currentLibellText As String = String.Empty
        Select Case type
            Case "sdm"
                If modifNonDesire.SourceMenace IsNot Nothing Then
                    For Each mnc In modifNonDesire.SourceMenace
                        currentLibellText = mnc.Libelle
                        NewPage(y)
                        gfx.DrawString(currentLibellText, font, XBrushes.Black, x, y)
                        y += 20
                    Next
                End If
            Case "sdr"
                If modifNonDesire.SourceRisque IsNot Nothing Then
                    For Each rsq In modifNonDesire.SourceRisque
                        currentLibellText = rsq.Libelle
                        NewPage(y)
                        gfx.DrawString(currentLibellText, font, XBrushes.Black, x, y)
                        y += 20
                    Next
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Same "sdm"/"sdr" line-per-label pattern as ImprimeAccesIllegitime, applied to a
    ''' DisparitionDonnee.
    ''' </summary>
    Private Sub ImprimeDisparitionDonnee(ByVal dispDonnee As DisparitionDonnee, ByVal type As String, ByVal x As Integer, ByRef y As Integer)
        Dim currentLibellText As String = String.Empty
        Select Case type
            Case "sdm"
                If dispDonnee.SourceMenace IsNot Nothing Then
                    For Each mnc In dispDonnee.SourceMenace
                        currentLibellText = mnc.Libelle
                        NewPage(y)
                        gfx.DrawString(currentLibellText, font, XBrushes.Black, x, y)
                        y += 20
                    Next
                End If
            Case "sdr"
                If dispDonnee.SourceRisque IsNot Nothing Then
                    For Each rsq In dispDonnee.SourceRisque
                        currentLibellText = rsq.Libelle
                        NewPage(y)
                        gfx.DrawString(currentLibellText, font, XBrushes.Black, x, y)
                        y += 20
                    Next
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Breaks the page only once y has reached the page height, then restarts at the 60-point top
    ''' margin on a new page with a new gfx. Callers invoke it before drawing: on an 842-point page,
    ''' y = 840 still draws on the current page, while y = 860 moves to a new one.
    ''' </summary>
    Private Sub NewPage(ByRef y As Integer)
        If y >= _page.Height.Point Then
            y = 60
            _page = document.AddPage()
            gfx = XGraphics.FromPdfPage(_page)
        End If
    End Sub
    ''' <summary>
    ''' Estimates a text block as 32.8 points per line. When the block will not fit below y, a page
    ''' break is made first so the heading and its lines start together at 60; otherwise y only
    ''' gains a 20-point gap. Example on an 842-point page with y = 600: 3 lines give 698.4, so y
    ''' becomes 620; 10 lines give 928, so a new page starts.
    ''' </summary>
    Private Sub NewPagePlainText(ByRef y As Integer, ByVal texte As List(Of String))
        If 32.8 * texte.Count + y > _page.Height.Point Then
            _page = document.AddPage()
            gfx = XGraphics.FromPdfPage(_page)
            y = 60
        Else
            y += 20
        End If
    End Sub

    ''' <summary>
    ''' Draws titre underlined and centred, shifted left by decal points; the sub-headings pass 30.
    ''' There is no page check here, so callers run NewPage beforehand. y then advances by 20.
    ''' </summary>
    Private Sub ImprimeTitre(ByVal titre As String, ByRef y As Integer, Optional decal As Integer = 0)
        gfx.DrawString(titre, fontSouligne, XBrushes.Black, (GetCenterPosition(titre)) - decal, y)
        y += 20
    End Sub

    ''' <summary>
    ''' Adds a cover page, then for each record: a page of general fields and free text, a page of
    ''' measures and illegitimate-access risk, a page for unwanted modification, a page for data
    ''' loss, and finally its attachments. An exception in the loop is logged and ends the loop, but
    ''' the document is still saved with the pages drawn so far.
    ''' </summary>
    Private Sub Print(ByVal _lstTrt As List(Of Traitement))

        Dim titleServName As String = String.Empty
        Dim lstMesureTraitement As List(Of MesureTraitement) = Nothing
        Dim accesIllegitime As AccesIllegitime = Nothing
        Dim modifNonDesiree As ModificationNonDesiree = Nothing
        Dim dispariDonnee As DisparitionDonnee = Nothing
        Dim lstDoc As List(Of Fichier) = Nothing

        ' currentX is the left margin for every body line; currentY restarts at 60 on each new
        ' page.
        Dim currentX As Integer = 60
        Dim currentY As Integer = 0

        _page = document.AddPage()
        gfx = XGraphics.FromPdfPage(_page)
        Dim titre = "Registre des traitements de la ville de Cylavex"
        ' The title is drawn in 15-point type, but both its centring and its vertical middle are
        ' computed from the 12-point measurement.
        gfx.DrawString(titre, New XFont("Verdana", 15), XBrushes.Black, New XPoint(GetCenterPosition(titre), (_page.Height.Point - gfx.MeasureString(titre, font).Height) / 2))
        Dim coordDPO = "Dupont Marie Email : marie.dupont@ville.example Tel : 003200000000 GSM : 32400000000"
        ' The contact lines sit at fixed y positions 800 and 830, near the bottom of the cover
        ' page, and are not derived from the page height.
        gfx.DrawString("Coordonnée DPD :" + coordDPO, New XFont("Verdana", 10), XBrushes.Black, 30, 800)

        Dim coordCollege = "Adresse :Rue de l'Exemple, 1, 1000 Ville Tel :003200000001"
        gfx.DrawString("Coordonnée Collège :" + coordCollege, New XFont("Verdana", 10), XBrushes.Black, 30, 830)

        ' This runs outside the Try below, so an exception while loading the logo leaves Print
        ' without the error log and without writing the response.
        Dim logo As XImage = XImage.FromFile(Server.MapPath("~/img/LogoTy.png"))
        gfx.DrawImage(logo, 20, 20)

        Try
            'Traite chaque traitement de manière individuelle
            For Each currentTrt In _lstTrt
                ' Null entries in the list are skipped without producing pages.
                If currentTrt IsNot Nothing Then
                    'TRAITEMENT
                    currentY = 60
                    ' Each record starts on a fresh page, whatever space is left on the previous
                    ' one.
                    _page = document.AddPage()
                    gfx = XGraphics.FromPdfPage(_page)
                    titleServName = currentTrt.Service.Libelle
                    ' The measures, the three risk objects and the attached files are captured
                    ' here for the later pages of the same record.
                    lstMesureTraitement = currentTrt.MesureTraitement.ToList()
                    accesIllegitime = currentTrt.AccesIllegitime
                    modifNonDesiree = currentTrt.ModificationNonDesiree
                    dispariDonnee = currentTrt.DisparitionDonnee
                    lstDoc = currentTrt.Fichier.ToList()

                    'ECRITURE PHASE 1
                    ImprimeTitre("Nom :" + currentTrt.Nom, currentY, 0)
                    gfx.DrawString("Service :" + titleServName, font, XBrushes.Black, currentX, currentY)
                    currentY += 20
                    gfx.DrawString("Agent encodeur :" + currentTrt.AgentEncodeur, font, XBrushes.Black, currentX, currentY)
                    currentY += 20
                    gfx.DrawString("Date de création :" & currentTrt.DateCrea, font, XBrushes.Black, currentX, currentY)
                    currentY += 20
                    gfx.DrawString("Date de dernière modification :" & currentTrt.DateModif, font, XBrushes.Black, currentX, currentY)
                    currentY += 20
                    ' The sections alternate NewPage and ImprimeTitre, so a heading never starts
                    ' below the bottom of the page.
                    ImprimeTitre("Données personnelles manipulées :", currentY, 0)
                    ImprimeElementGlossaire(currentTrt, "dcp", currentX, currentY)
                    NewPage(currentY)
                    ImprimeTitre("Données à caractère sensible manipulé :", currentY, 0)
                    ImprimeElementGlossaire(currentTrt, "dcs", currentX, currentY)
                    NewPage(currentY)
                    ImprimeTitre("Support de conservation des données :", currentY, 0)
                    ImprimeElementGlossaire(currentTrt, "sdd", currentX, currentY)
                    ' y grows by 20 plus the measured height of the line before the page check, so
                    ' this line ends up lower than the others. For example, a measured height of
                    ' 14 moves y by 34.
                    currentY += 20 + CInt(gfx.MeasureString("Durée de conservation des données :" + currentTrt.DureeConservationDonnee.Libelle, font).Height)
                    NewPage(currentY)
                    gfx.DrawString("Durée de conservation des données :" + currentTrt.DureeConservationDonnee.Libelle, font, XBrushes.Black, currentX, currentY)
                    currentY += 20
                    NewPage(currentY)
                    ' Both legitimation properties, DureeConservationDonnee and PersonneConcernee,
                    ' must be set; a missing one throws, and the outer catch ends the whole loop.
                    gfx.DrawString("Base de légitimation personnelle:" + currentTrt.LegitimationCaracterePersonnel.Libelle, font, XBrushes.Black, currentX, currentY)
                    currentY += 20
                    NewPage(currentY)
                    gfx.DrawString("Base de légitimation sensible:" + currentTrt.LegitimationCaractereSensible.Libelle, font, XBrushes.Black, currentX, currentY)
                    currentY += 20
                    NewPage(currentY)

                    ' The boolean is printed as "Oui" or "Non".
                    If currentTrt.DonneeAJour = True Then
                        gfx.DrawString("Les données sont-elles tenues à jour ? Oui", font, XBrushes.Black, currentX, currentY)
                    Else
                        gfx.DrawString("Les données sont-elles tenues à jour ? Non", font, XBrushes.Black, currentX, currentY)
                    End If
                    currentY += 20
                    NewPage(currentY)
                    gfx.DrawString("Type de personne concernée :" + currentTrt.PersonneConcernee.Libelle, font, XBrushes.Black, currentX, currentY)

                    currentY += 20
                    ' CoupeTexte splits the free text into lines of about 70 characters;
                    ' NewPagePlainText then decides whether the heading and these lines fit below
                    ' currentY.
                    Dim lstStr As List(Of String) = CoupeTexte(currentTrt.PrincipeProportionnalite)
                    NewPagePlainText(currentY, lstStr)
                    gfx.DrawString("Principe de proportionalité :", fontSouligne, XBrushes.Black, currentX, currentY)
                    currentY += 20
                    For Each str As String In lstStr
                        gfx.DrawString(str, font, XBrushes.Black, currentX, currentY)
                        currentY += 20
                    Next

                    lstStr = CoupeTexte(currentTrt.GestionSousTraitance)
                    NewPagePlainText(currentY, lstStr)
                    gfx.DrawString("Gestion de la sous-traitance :", fontSouligne, XBrushes.Black, currentX, currentY)
                    currentY += 20
                    For Each str As String In lstStr
                        NewPage(currentY)
                        gfx.DrawString(str, font, XBrushes.Black, currentX, currentY)
                        currentY += 20
                    Next

                    lstStr = CoupeTexte(currentTrt.RemContact)
                    NewPagePlainText(currentY, lstStr)
                    gfx.DrawString("Remarque contact :", fontSouligne, XBrushes.Black, currentX, currentY)
                    currentY += 20
                    For Each str As String In lstStr
                        NewPage(currentY)
                        gfx.DrawString(str, font, XBrushes.Black, currentX, currentY)
                        currentY += 20
                    Next


                    lstStr = CoupeTexte(currentTrt.RemDPD)
                    NewPagePlainText(currentY, lstStr)
                    gfx.DrawString("Remarque DPO :", fontSouligne, XBrushes.Black, currentX, currentY)
                    currentY += 20
                    For Each str As String In lstStr
                        NewPage(currentY)
                        gfx.DrawString(str, font, XBrushes.Black, currentX, currentY)
                        currentY += 20
                    Next

                    ' Measures always start on a new page.
                    _page = document.AddPage()
                    gfx = XGraphics.FromPdfPage(_page)

                    currentY = 60

                    ImprimeTitre("Mesure existante ou prévue contre les risques :", currentY, 0)
                    currentY += 20

                    If lstMesureTraitement IsNot Nothing Then
                        ' Measures are numbered from 1 ("Mesure 1 :", "Mesure 2 :" …). The title
                        ' is drawn at currentY, then NewPagePlainText either adds 20 or moves to a
                        ' new page before the explanation lines are drawn.
                        For i = 0 To lstMesureTraitement.Count - 1
                            gfx.DrawString("Mesure " & (i + 1) & " :" & lstMesureTraitement(i).Titre, fontSouligne, XBrushes.Black, currentX, currentY)
                            lstStr = CoupeTexte(lstMesureTraitement(i).Explication)
                            NewPagePlainText(currentY, lstStr)
                            For Each str As String In lstStr
                                NewPage(currentY)
                                gfx.DrawString(str, font, XBrushes.Black, currentX, currentY)
                                currentY += 20
                            Next
                        Next
                    End If
                    currentY += 20
                    NewPage(currentY)
                    ImprimeTitre("Accès illégitime aux données :", currentY, 0)
                    ' The 30-point decal offsets the sub-headings to the left of the section
                    ' title.
                    ImprimeTitre("Menaces pouvant permettre la réalisation du risque :", currentY, 30)
                    If accesIllegitime IsNot Nothing Then ImprimeAccesIllegitime(accesIllegitime, "sdm", currentX, currentY)
                    currentY += 20
                    NewPage(currentY)
                    ImprimeTitre("Sources pouvant être à l'origine de ces menaces :", currentY, 30)
                    If accesIllegitime IsNot Nothing Then ImprimeAccesIllegitime(accesIllegitime, "sdr", currentX, currentY)
                    currentY += 20
                    NewPage(currentY)
                    ImprimeTitre("Mesures identifiées qui contribuent à traiter le risque :", currentY, 30)
                    If accesIllegitime IsNot Nothing Then
                        If accesIllegitime.MesureTraitement IsNot Nothing Then
                            For Each mesure In accesIllegitime.MesureTraitement
                                NewPage(currentY)
                                gfx.DrawString(mesure.Titre, font, XBrushes.Black, currentX, currentY)
                                currentY += 20
                            Next
                        End If
                    End If
                    currentY += 20
                    NewPage(currentY)
                    ' Without an AccesIllegitime, the two labels are still printed with empty
                    ' values, so the layout does not change.
                    If accesIllegitime IsNot Nothing Then
                        gfx.DrawString("Gravité du risque :" + accesIllegitime.Gravite.Libelle, font, XBrushes.Black, currentX, currentY)
                        currentY += 20
                        NewPage(currentY)
                        gfx.DrawString("Vraisemblance du risque :" + accesIllegitime.Vraisemblance.Libelle, font, XBrushes.Black, currentX, currentY)
                    Else
                        gfx.DrawString("Gravité du risque :", font, XBrushes.Black, currentX, currentY)
                        currentY += 20
                        NewPage(currentY)
                        gfx.DrawString("Vraisemblance du risque :", font, XBrushes.Black, currentX, currentY)
                    End If


                    ' Unwanted modification gets its own page, laid out like the
                    ' illegitimate-access section.
                    _page = document.AddPage()
                    gfx = XGraphics.FromPdfPage(_page)
                    currentY = 60
                    ImprimeTitre("Modification non désirées de données :", currentY, 0)
                    ImprimeTitre("Menaces pouvant permettre la réalisation du risque :", currentY, 30)
                    If modifNonDesiree IsNot Nothing Then ImprimeModificationNonDesiree(modifNonDesiree, "sdm", currentX, currentY)
                    NewPage(currentY)
                    ImprimeTitre("Sources pouvant être à l'origine de ces menaces :", currentY, 30)
                    If modifNonDesiree IsNot Nothing Then ImprimeModificationNonDesiree(modifNonDesiree, "sdr", currentX, currentY)
                    currentY += 20
                    NewPage(currentY)
                    ImprimeTitre("Mesures identifées qui contribuent à traiter le risque :", currentY, 30)
                    If modifNonDesiree IsNot Nothing Then
                        If modifNonDesiree.MesureTraitement IsNot Nothing Then
                            For Each mesure In modifNonDesiree.MesureTraitement
                                NewPage(currentY)
                                gfx.DrawString(mesure.Titre, font, XBrushes.Black, currentX, currentY)
                                currentY += 20
                            Next
                        End If
                    End If
                    currentY += 20
                    NewPage(currentY)
                    If modifNonDesiree IsNot Nothing Then
                        gfx.DrawString("Gravité du risque :" + modifNonDesiree.Gravite.Libelle, font, XBrushes.Black, currentX, currentY)
                        currentY += 20
                        NewPage(currentY)
                        gfx.DrawString("Vraisemblance du risque :" + modifNonDesiree.Vraisemblance.Libelle, font, XBrushes.Black, currentX, currentY)
                    Else
                        gfx.DrawString("Gravité du risque :", font, XBrushes.Black, currentX, currentY)
                        currentY += 20
                        NewPage(currentY)
                        gfx.DrawString("Vraisemblance du risque :", font, XBrushes.Black, currentX, currentY)
                    End If


                    ' Data loss gets its own page, with the same layout as the two previous risk
                    ' sections.
                    _page = document.AddPage()
                    gfx = XGraphics.FromPdfPage(_page)
                    currentY = 60
                    ImprimeTitre("Disparition de données :", currentY, 0)
                    ImprimeTitre("Menaces pouvant permettre la réalisation du risque :", currentY, 30)
                    If dispariDonnee IsNot Nothing Then ImprimeDisparitionDonnee(dispariDonnee, "sdm", currentX, currentY)
                    currentY += 20
                    NewPage(currentY)
                    ImprimeTitre("Sources pouvant être à l'origine de ces menaces :", currentY, 30)
                    If dispariDonnee IsNot Nothing Then ImprimeDisparitionDonnee(dispariDonnee, "sdr", currentX, currentY)
                    currentY += 20
                    NewPage(currentY)
                    ImprimeTitre("Mesures identifiées qui contribuent à traiter le risque :", currentY, 30)
                    If dispariDonnee IsNot Nothing Then
                        If dispariDonnee.MesureTraitement IsNot Nothing Then
                            For Each mesure In dispariDonnee.MesureTraitement
                                NewPage(currentY)
                                gfx.DrawString(mesure.Titre, font, XBrushes.Black, currentX, currentY)
                                currentY += 20
                            Next
                        End If
                    End If
                    currentY += 20
                    NewPage(currentY)
                    If dispariDonnee IsNot Nothing Then
                        gfx.DrawString("Gravité du risque :" + dispariDonnee.Gravite.Libelle, font, XBrushes.Black, currentX, currentY)
                        currentY += 20
                        NewPage(currentY)
                        gfx.DrawString("Vraisemblance du risque :" + dispariDonnee.Vraisemblance.Libelle, font, XBrushes.Black, currentX, currentY)
                    Else
                        gfx.DrawString("Gravité du risque :", font, XBrushes.Black, currentX, currentY)
                        currentY += 20
                        NewPage(currentY)
                        gfx.DrawString("Vraisemblance du risque :", font, XBrushes.Black, currentX, currentY)
                    End If

                    ' Attachments are handled by the extension of Nom: .pdf pages are imported,
                    ' .txt content is drawn as text, .doc/.docx go through Word and
                    ' .xls/.xlsx/.xlk through Excel; other files are ignored. Each file has its
                    ' own Try, so a failing file is skipped and the rest continue.
                    If lstDoc IsNot Nothing Then
                        For Each currentDoc In lstDoc
                            Try
                                ' These tests lowercase Nom, except the .txt test, which matches
                                ' the extension exactly as stored.
                                If currentDoc.Nom.ToLower().EndsWith(".pdf") Then
                                    Try

                                        ' Pages can only be added to another PdfSharp document
                                        ' from a source opened in Import mode. A read failure is
                                        ' logged and only this file is skipped.
                                        Dim pdfDoc As PdfDocument = PdfReader.Open(Server.MapPath(currentDoc.Path), PdfDocumentOpenMode.Import)
                                        For i = 0 To pdfDoc.PageCount - 1
                                            _page = pdfDoc.Pages(i)
                                            document.AddPage(_page)
                                        Next
                                    Catch ex As Exception
                                        log.Fatal("Erreur lors de la lecture du fichier PDF :" & currentDoc.Path, ex)
                                    End Try
                                ElseIf currentDoc.Nom.EndsWith(".txt") Then
                                    ' The whole file is read into memory, then split and paginated
                                    ' like the free-text fields above.
                                    Dim reader As StreamReader = New StreamReader(Server.MapPath(currentDoc.Path))
                                    Dim str As String = String.Empty
                                    str = reader.ReadToEnd()
                                    reader.Close()
                                    lstStr = CoupeTexte(str)
                                    NewPagePlainText(currentY, lstStr)
                                    gfx.DrawString("Fichier texte :" + currentDoc.Nom, fontSouligne, XBrushes.Black, currentX, currentY)
                                    currentY += 20
                                    For Each strFile As String In lstStr
                                        NewPage(currentY)
                                        gfx.DrawString(strFile, font, XBrushes.Black, currentX, currentY)
                                        currentY += 20
                                    Next

                                ElseIf currentDoc.Nom.ToLower().EndsWith(".doc") OrElse currentDoc.Nom.ToLower().EndsWith(".docx") Then
                                    ' A Word instance is created per document; the Finally block
                                    ' calls Quit so it is closed even when opening or converting
                                    ' fails.
                                    Dim wordApp As New Microsoft.Office.Interop.Word.Application
                                    Try
                                        ' Missing.Value fills each optional COM argument so Word
                                        ' applies its defaults.
                                        Dim parDefau As Object = System.Reflection.Missing.Value
                                        wordApp.Visible = False
                                        wordApp.ScreenUpdating = False
                                        Dim fileName As Object = currentDoc.Path


                                        Dim docs = wordApp.Documents
                                        Dim wordDoc = docs.Open(Server.MapPath(fileName.ToString()), parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau)
                                        wordDoc.Activate()

                                        Dim outputFileName As Object = Nothing


                                        ' The PDF is written next to the source, at the source's
                                        ' full path lowercased with its extension replaced by
                                        ' .pdf; for example Rapport.DOCX becomes rapport.pdf in
                                        ' the same folder.
                                        If fileName.ToString().ToLower().EndsWith(".doc") Then
                                            outputFileName = wordDoc.FullName.ToLower().Replace(".doc", ".pdf")
                                        ElseIf fileName.ToString().ToLower().EndsWith(".docx") Then
                                            outputFileName = wordDoc.FullName.ToLower().Replace(".docx", ".pdf")
                                        End If
                                        Dim pdfFormat As Object = Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatPDF
                                        wordDoc.SaveAs(outputFileName, pdfFormat, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau, parDefau)


                                        ' The source is closed without saving changes, then the
                                        ' converted PDF is reopened in Import mode and its pages
                                        ' are appended.
                                        Dim paramDefautSaveOption As Object = Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges
                                        wordDoc.Close(paramDefautSaveOption, parDefau, parDefau)
                                        Dim pdfDoc As PdfDocument = PdfReader.Open(outputFileName.ToString(), PdfDocumentOpenMode.Import)
                                        For i = 0 To pdfDoc.PageCount - 1
                                            _page = pdfDoc.Pages(i)
                                            document.AddPage(_page)
                                        Next

                                    Finally
                                        wordApp.Quit()
                                    End Try
                                ElseIf currentDoc.Nom.ToLower().EndsWith(".xls") OrElse currentDoc.Nom.ToLower().EndsWith(".xlsx") OrElse currentDoc.Nom.ToLower().EndsWith(".xlk") Then
                                    ' Excel is handled like Word: hidden, the workbook converted
                                    ' to a PDF beside it, and Quit called in the Finally block.
                                    Dim excelApp As New Microsoft.Office.Interop.Excel.Application()
                                    Try
                                        excelApp.Visible = False
                                        excelApp.ScreenUpdating = False
                                        Dim fileName As Object = currentDoc.Path
                                        Dim wBk As Workbook = excelApp.Workbooks.Open(Server.MapPath(fileName.ToString()))
                                        wBk.Activate()
                                        Dim outputFile As Object = Nothing
                                        If wBk.FullName.ToLower().EndsWith("xls") Then
                                            outputFile = wBk.FullName.ToLower().Replace(".xls", ".pdf")
                                        ElseIf wBk.FullName.ToLower().EndsWith("xlsx") Then
                                            outputFile = wBk.FullName.ToLower().Replace(".xlsx", ".pdf")
                                        ElseIf wBk.FullName.ToLower().EndsWith("xlk") Then
                                            outputFile = wBk.FullName.ToLower().Replace(".xlk", ".pdf")
                                        End If

                                        Dim pdf As Object = 57
                                        ' A SaveAs exception is swallowed here; the Open of
                                        ' outputFile below still runs inside the per-file Try.
                                        Try
                                            wBk.SaveAs(outputFile, pdf)
                                        Catch ex As Exception
                                        End Try

                                        Dim option_ As Object = XlSaveAction.xlDoNotSaveChanges
                                        wBk.Close(option_)
                                        Dim pdfDoc As PdfDocument = PdfReader.Open(outputFile.ToString(), PdfDocumentOpenMode.Import)
                                        For i = 0 To pdfDoc.PageCount - 1
                                            _page = pdfDoc.Pages(i)
                                            document.AddPage(_page)
                                        Next
                                    Finally
                                        excelApp.Quit()
                                    End Try
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            log.Fatal("Erreur lors de l'impression d'un/des traitement(s)." + Environment.NewLine + "Inner exception :" + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), ex)
        End Try

        Try
            ' The finished document is rendered into memory so its length is known before headers
            ' are sent.
            Dim ms As New MemoryStream()
            ' False keeps the stream open, so Length and ToArray still work after the save.
            document.Save(ms, False)

            ' Anything already buffered is cleared so the response carries only the PDF bytes and
            ' these headers.
            Response.Clear()
            Response.ClearHeaders()
            Response.ClearContent()
            Response.ContentType = "application/pdf"
            Response.AddHeader("content-length", ms.Length.ToString())
            ' The attachment disposition makes the browser download the file under the fixed name
            ' RegistreTraitement.pdf.
            Response.AddHeader("Content-Disposition", "attachment; filename=RegistreTraitement.pdf")
            Response.BinaryWrite(ms.ToArray())
            Response.Flush()
            ms.Close()
            Response.End()
        Catch ex As System.IO.IOException
            ' An IOException is logged separately from other failures of the response write.
            log.Fatal("Erreur lors du téléchargement de l'export PDG. Fichier déjà ouvert." + Environment.NewLine + "Inner exception :" + Environment.NewLine + ex.InnerException?.ToString(), ex)
        Catch ex As Exception
            log.Fatal("Erreur lors du téléchargement de l'export PDF." + Environment.NewLine + "Inner exception :" + Environment.NewLine + ex.InnerException?.ToString(), ex)
        End Try

    End Sub

    ''' <summary>
    ''' Splits text into lines for drawing. Null or empty text gives an empty list, and text of 70
    ''' characters or fewer gives a single line. Longer text is cut just before a space once the
    ''' current piece exceeds 70 characters, so each new piece starts with that space. A run of more
    ''' than 70 characters with no space stays in one piece.
    ''' </summary>
    Private Function CoupeTexte(ByVal texte As String) As List(Of String)
        Dim lst As New List(Of String)
        Dim temp As String = String.Empty
        Try
            If Not String.IsNullOrEmpty(texte) Then
                If texte.Length > 70 Then
                    For i = 0 To texte.Length - 1
                        temp &= texte(i)
                        ' Example: in a 100-character text whose only space is at index 75, the
                        ' piece reaches 75 characters at i = 74; the next character is the space,
                        ' so those 75 are emitted. The remaining 25, starting with the space, are
                        ' emitted at i = 99. The i + 1 < Length - 1 test never cuts on the last
                        ' two characters.
                        If temp.Length > 70 AndAlso i + 1 < texte.Length - 1 AndAlso texte(i + 1) = " "c Then
                            lst.Add(temp)
                            temp = String.Empty
                        ElseIf i >= texte.Length - 1 Then
                            lst.Add(temp)
                        End If

                    Next
                Else
                    lst.Add(texte)
                End If
            End If
        Catch ex As Exception

        End Try
        ' If an exception occurs, the lines collected so far are still returned.
        Return lst
    End Function

End Class
End Namespace
