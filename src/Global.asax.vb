''' <summary>
''' Starts the application (CtcComms.InitApp) and signs each new session in through the sign-in
''' service as the user that the SignInUser setting names.
''' </summary>
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        InitApp()
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        IGWebAppSecure.Main.SignIn(System.Configuration.ConfigurationManager.AppSettings("SignInUser"))
    End Sub
End Class
