Imports System.Web.Mvc

Namespace mvcLocation
''' <summary>
''' Declares no actions of its own; it has only what Controller provides.
''' </summary>
Public Class LoginController
    Inherits System.Web.Mvc.Controller

End Class
End Namespace
