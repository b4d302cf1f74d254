Imports System.Web.Mvc
Imports System.Web.Optimization
Imports System.Web.Routing

Public Class WebApiApplication
    Inherits System.Web.HttpApplication

    ''' <summary>
    ''' Runs once at application start: areas are registered first, then the global filters, routes
    ''' and script bundles.
    ''' </summary>
    Sub Application_Start()
        AreaRegistration.RegisterAllAreas()

        FilterConfig.RegisterGlobalFilters(GlobalFilters.Filters)
        RouteConfig.RegisterRoutes(RouteTable.Routes)
        BundleConfig.RegisterBundles(BundleTable.Bundles)
    End Sub
End Class
