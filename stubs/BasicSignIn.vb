' Stand-in for IIS's Windows sign-in: the request is signed in under its HTTP Basic name.
Imports System.Security.Principal
Imports System.Web

Public Class BasicSignIn
    Implements IHttpModule

    Public Sub Init(app As HttpApplication) Implements IHttpModule.Init
        AddHandler app.AuthenticateRequest,
            Sub()
                Dim header = app.Request.Headers("Authorization")
                If header Is Nothing Then
                    app.Response.StatusCode = 401
                    app.Response.AddHeader("WWW-Authenticate", "Basic realm=""AD""")
                    app.CompleteRequest()
                Else
                    ' Any password is accepted here, unlike IIS Windows authentication, which
                    ' checks it.
                    Dim name = Text.Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6))).Split(":"c)(0)
                    app.Context.User = New GenericPrincipal(New GenericIdentity(name), Nothing)
                End If
            End Sub
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub
End Class
