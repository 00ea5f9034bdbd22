Imports System.Configuration
Imports System.Web.Configuration
Imports CylaTia.Administration

''' <summary>
''' The start of the site: fills the Application values that the pages read.
''' </summary>
Public Class GlobalApplication
    Inherits System.Web.HttpApplication

    Protected Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        Application("LanguageManager") = New LanguageManager
        Application("MEWebPath") = ConfigurationManager.AppSettings("MEWebPath")
        Application("SessionCookieName") = CType(ConfigurationManager.GetSection("system.web/sessionState"), SessionStateSection).CookieName
    End Sub
End Class
