Imports System.Web.Mvc

Public Class HomeController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Needs a non-null company, since StartsWith runs on it first; the key is only tested for
    ''' being non-empty.
    ''' </summary>
    Public Function isKeyValid(sCompany As String, sKey As String) As Boolean
        ' Names beginning with "Demo Company" get a non-empty key, so they pass the key check
        ' below.
        If sCompany.StartsWith("Demo Company") Then
            sKey = "NotReQ"
        End If
        If sCompany = "" Then Return False
        If sKey = "" Then Return False
        Dim sessionId As String = Session.SessionID
        System.IO.Directory.CreateDirectory(kmtUtils.GetTempFolder() & "\K-sessions")
        ' The file is named after the session ID, so each session gets its own record of the
        ' company.
        Dim sSessionFile As String = kmtUtils.GetTempFolder() & "\K-sessions\" & sessionId & ".TXT"
        kmtUtils.WriteCompleteFile(sSessionFile, sCompany)
        ViewBag.Company = kmtWebUtils.CleanCompanyName(sCompany)
        Return True
    End Function



    Function Index() As System.Web.Mvc.ActionResult
        Dim sCompany As String = System.Web.HttpContext.Current.Request.Params.Item("Company")
        Dim sKey As String = System.Web.HttpContext.Current.Request.Params.Item("Key")
        ' Missing parameters become empty strings, which isKeyValid then rejects.
        If sCompany Is Nothing Then sCompany = ""
        If sKey Is Nothing Then sKey = ""
        If isKeyValid(sCompany, sKey) Then
            Session.Add("pelritoSessions", "True")
            Return View()
        End If
        Return View("AuthenticationRequired")
    End Function

End Class
