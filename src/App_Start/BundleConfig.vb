Imports System.Web.Optimization

Public Module BundleConfig
    Public Sub RegisterBundles(ByVal bundles As BundleCollection)
        ' Registers a single style bundle that serves the site stylesheet under ~/Content/css.
        bundles.Add(New StyleBundle("~/Content/css").Include("~/Content/Site.css"))
    End Sub
End Module
