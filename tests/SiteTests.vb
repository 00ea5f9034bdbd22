Imports Xunit

<Collection("Site")>
Public Class SiteTests
    Private ReadOnly _Site As SiteFixture

    Public Sub New(ByVal Site As SiteFixture)
        _Site = Site
    End Sub

    <Fact>
    Public Sub LandingPageLinksToSignIn()
        Using oBrowser As New Browser(_Site)
            ' An empty path requests the base address itself, and the landing page must answer 200
            ' without sign-in.
            Dim sPage As String = oBrowser.Get("")
            Assert.Equal(Net.HttpStatusCode.OK, oBrowser.LastStatus)
            Assert.Contains("href=""Login.aspx""", sPage)
        End Using
    End Sub
End Class
