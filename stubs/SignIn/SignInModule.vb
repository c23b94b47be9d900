' Stand-in for the sign-in (a service not rebuilt here): a session without a user gets the signed-in user's
' values from web.config's appSettings.
Imports System.Configuration

Public Class SignInModule
    Implements IHttpModule

    Public Sub Init(application As HttpApplication) Implements IHttpModule.Init
        AddHandler application.PostAcquireRequestState,
            Sub()
                Dim session = HttpContext.Current.Session
                If session Is Nothing OrElse session("UserID") IsNot Nothing Then Return
                For Each key In {"UserID", "ScreenResolution", "CultureInfo", "UserCultureInfo", "ImpersonatingUser", "PassiveNode"}
                    session(key) = ConfigurationManager.AppSettings(key)
                Next
            End Sub
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub
End Class
