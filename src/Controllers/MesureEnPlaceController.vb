Imports System
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Mvc.Ajax

Namespace Controllers
''' <summary>
''' Every action only returns a view or a redirect. No model is passed to any view, and neither id
''' nor the form collection is read.
''' </summary>
Public Class MesureEnPlaceController
    Inherits System.Web.Mvc.Controller

    Function Index() As ActionResult

        Return View()
    End Function

    ''' <summary>
    ''' The id is bound from the route, as in MesureEnPlace/Edit/5, so it must be present and
    ''' convert to Integer for the action to run.
    ''' </summary>
    Function Details(ByVal id As Integer) As ActionResult

        Return View()
    End Function

    Function Create() As ActionResult

        Return View()
    End Function

    'POST: MesureEnPlace/Create
    <HttpPost>
    Function Create(ByVal collection As FormCollection) As ActionResult
        Try
            ' The POST actions redirect to Index, so refreshing after a submit does not send the
            ' form again. The Catch returns the default view.
            Return RedirectToAction("Index")
        Catch
            Return View()
        End Try
    End Function

    Function Edit(ByVal id As Integer) As ActionResult

        Return View()
    End Function

    'POST: MesureEnPlace/Edit/5
    <HttpPost>
    Function Edit(ByVal id As Integer, ByVal collection As FormCollection) As ActionResult
        Try
            Return RedirectToAction("Index")
        Catch
            Return View()
        End Try
    End Function

    Function Delete(ByVal id As Integer) As ActionResult

        Return View()
    End Function

    'POST: MesureEnPlace/Delete/5
    <HttpPost>
    Function Delete(ByVal id As Integer, ByVal collection As FormCollection) As ActionResult
        Try
            Return RedirectToAction("Index")
        Catch
            Return View()
        End Try
    End Function
End Class
End Namespace
