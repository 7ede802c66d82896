Imports System.Data.Entity
Imports System.Web.Mvc
Imports System.Linq

Namespace Controllers
''' <summary>
''' Shows and changes the role assigned to each user, grouped by service. Every action fills the
''' same ViewBag entries (services sorted by label, the chosen service's users sorted by display
''' name, all roles, and the selected service, user and role ids) and renders the GererRole view.
''' GererRole starts on the first service and its first user. WhatCall reselects around a posted
''' user. AttribuerRole keeps the posted service and saves a new role when Attribuer is non-empty
''' and the user exists. All actions share one context created per controller instance.
''' </summary>
Public Class GestionRoleController
    Inherits Controller

    Private ctx As RegistreTraitementContext
    Public Sub New()
        ctx = New RegistreTraitementContext()
    End Sub

    ' GET: /GestionRole/GererRole
    Function GererRole(postbackDropDown As String) As ActionResult

        ViewBag.Service = ctx.Service.OrderBy(Function(x) x.Libelle).ToList()

        ' Takes the first entry of the label-sorted list, so an empty Service table throws here.
        Dim ServCurr As Int64 = CType(ViewBag.Service, List(Of Service))(0).Id
        Dim UsrCurr As List(Of Utilisateur) = ctx.Utilisateur.Where(Function(x) x.IdService = ServCurr).OrderBy(Function(x) x.DisplayName).ToList()
        ViewBag.Utilisateur = UsrCurr
        ViewBag.Role = ctx.Role.ToList()
        'on souhaite que CurrUsrRole soit l'id de role du premier Utilisateur
        Dim CurrUsrRoleId As Int64 = If(UsrCurr.FirstOrDefault()?.IdRole, 0) 'l'id du role de cet utilisateur, s'il y en a un
        ViewBag.CurrUsrRole = CurrUsrRoleId
        ViewBag.CurrServ = CType(ViewBag.Service, List(Of Service))(0).Id
        ViewBag.CurrUsr = UsrCurr.FirstOrDefault()?.Id
        ViewBag.Hidden = "none"
        Return View()
    End Function

    <HttpPost()> _
    Function WhatCall(usr As Int64) As ActionResult
        Dim CurrUsr As Utilisateur
        CurrUsr = ctx.Utilisateur.FirstOrDefault(Function(x) x.Id = usr)
        ViewBag.Service = ctx.Service.OrderBy(Function(x) x.Libelle).ToList()
        ' Lists the chosen user's own service, so the view moves to that user's service.
        ViewBag.Utilisateur = ctx.Utilisateur.Where(Function(x) x.IdService = CurrUsr.IdService).OrderBy(Function(x) x.DisplayName).ToList()
        ViewBag.Role = ctx.Role.ToList()
        ViewBag.CurrUsrRole = CurrUsr.IdRole 'l'id du role de cet utilisateur
        ViewBag.CurrUsr = CurrUsr.Id
        ViewBag.CurrServ = CurrUsr.IdService

        Return View("GererRole")
    End Function

    <HttpPost()> _
    Function AttribuerRole(Service As Int64, usr As Int64?, Role As Int64, Attribuer As String) As ActionResult

        ViewBag.Service = ctx.Service.OrderBy(Function(x) x.Libelle).ToList()
        ViewBag.Role = ctx.Role.ToList()
        Dim UserList As List(Of Utilisateur) = ctx.Utilisateur.Where(Function(x) x.IdService = Service).OrderBy(Function(x) x.DisplayName).ToList()
        ViewBag.Utilisateur = UserList
        Dim UsrCurr As Utilisateur = ctx.Utilisateur.FirstOrDefault(Function(x) x.Id = usr)
        ' When the posted user is unknown or not in the posted service, this falls back to the
        ' service's first user, as GererRole does.
        If UsrCurr Is Nothing OrElse UsrCurr.IdService <> Service Then
            Dim CurrUsrRoleId As Int64 = If(UserList.FirstOrDefault()?.IdRole, 0)
            ViewBag.CurrUsrRole = CurrUsrRoleId
            ViewBag.CurrUsr = UserList.FirstOrDefault()?.Id
            ViewBag.CurrServ = Service
        Else
            ViewBag.CurrUsrRole = UsrCurr.IdRole
            ViewBag.CurrUsr = UsrCurr.Id
            ViewBag.CurrServ = UsrCurr.IdService
        End If
        If String.IsNullOrEmpty(Attribuer) = False AndAlso UsrCurr IsNot Nothing Then
            Dim UsrToUpdate As Utilisateur = ctx.Utilisateur.FirstOrDefault(Function(x) x.Id = usr)
            UsrToUpdate.Role = ctx.Role.FirstOrDefault(Function(x) x.Id = Role)
            ctx.SaveChanges()
            ' Overwrites the selection set above, so the view shows the updated user even when
            ' that user is outside the posted service.
            ViewBag.CurrUsrRole = UsrToUpdate.IdRole
            ViewBag.CurrServ = UsrToUpdate.IdService
            ViewBag.CurrUsr = UsrToUpdate.Id
        End If

        Return View("GererRole")
    End Function

End Class
End Namespace
