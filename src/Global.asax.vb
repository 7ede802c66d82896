Imports System.Web.Mvc
Imports System.Web.Optimization
Imports System.Web.Routing

Public Class MvcApplication
	Inherits System.Web.HttpApplication

	''' <summary>
	''' Runs once at startup: it registers areas, filters, routes and bundles, then configures
	''' log4net from the config file and sets the PdfSharp font resolver.
	''' </summary>
	Protected Sub Application_Start()
		AreaRegistration.RegisterAllAreas()

		FilterConfig.RegisterGlobalFilters(GlobalFilters.Filters)
		RouteConfig.RegisterRoutes(RouteTable.Routes)
		BundleConfig.RegisterBundles(BundleTable.Bundles)

		log4net.Config.XmlConfigurator.Configure()
		' log4net calls ToString on this object when it renders each event, so the user name is
		' read per log call.
		log4net.GlobalContext.Properties("user") = New HttpContextUserNameProvider()
		PdfSharp.Fonts.GlobalFontSettings.FontResolver = New FontResolver()


	End Sub
End Class
