' Sign-in stand-in: the hospital system's sign-in is not part of this project. Served at /SignIn.axd,
' it stores UserCode and HoCode from the request in the session, as that sign-in does for the desk's page.
' An empty UserCode leaves the session without one.
Public Class SignIn
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        context.Session.Clear()
        If Len(context.Request("UserCode")) > 0 Then
            context.Session("UserCode") = context.Request("UserCode")
            context.Session("HoCode") = context.Request("HoCode")
        End If
    End Sub

End Class
