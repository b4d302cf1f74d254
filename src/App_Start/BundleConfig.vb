Imports System.Web.Optimization

''' <summary>
''' Served under ~/bundles/dashboard, a path RouteConfig keeps out of MVC routing.
''' </summary>
Public Module BundleConfig
    Public Sub RegisterBundles(ByVal bundles As BundleCollection)
        bundles.Add(New ScriptBundle("~/bundles/dashboard").Include("~/Scripts/dashboard.js"))
    End Sub
End Module
