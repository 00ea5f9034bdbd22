Imports System.Web.UI

Partial Public Class Clients
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' A POST is handed to the "Skins" handler first. Every request then gets the "Skins" form
    ''' written, and the response ends.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If (Me.Request.HttpMethod = "POST") Then
            Global.iPhoneConfiguration.HandleWebFormPostBack("Skins", Me.Request, Me.Response)
        End If
        Me.Response.Write(Global.iPhoneConfiguration.GetWebForm("Skins", "", ""))
        Me.Response.End()
    End Sub
End Class
