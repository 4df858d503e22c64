Imports System.Text.RegularExpressions

''' <summary>Session set-up from the registry (Global.asax.vb), seen through the pages that use it.</summary>
<Collection("site")>
Public Class GlobalTests
    Private ReadOnly site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    <Fact>
    Public Sub WithoutSiteKeyTheDefaultsStand()
        ' A fresh session that has not signed in sees the defaults that apply when no site key is
        ' set.
        Dim s As WebSession = site.NewSession()
        Assert.Matches("<title>\S.* 9\.0</title>", s.GetPage("login.aspx").Body)
        Dim main As Page = s.SignIn("alice", "alice", SampleVault)
        ' The default frame sizes: search pane 60 pixels high, explore pane 260 and task pane 140
        ' pixels wide, listing pane 70 percent high.
        Assert.Contains("rows=""60,*""", main.Body)
        Assert.Contains("cols=""260,*,140""", main.Body)
        Assert.Contains("rows=""70%,*""", main.Body)
        ' Without MimeTypes, the listing script gets the default list of extensions.
        Assert.Contains("g_szBrowserExtensions = "".htm.html.pdf""", s.GetPage("doclisting.aspx").Body)
        ' The search pane offers the thumbnail view mode only when view mode changes are allowed.
        Assert.Contains("viewmode=2", s.GetPage("searchpane.aspx").Body)
    End Sub

    <Fact>
    Public Sub SiteKeyValuesReplaceTheDefaults()
        ' The site key values for this fixture. The vault id is written without braces, and
        ' MimeTypes is a nested key.
        Dim values As New Dictionary(Of String, Object) From {
            {"ExplorePaneWidthInPixels", 300}, {"TaskPaneWidthInPixels", 150}, {"SearchPaneHeightInPixels", 80},
            {"ListingPaneHeightInPercentages", 55}, {"AllowViewModeChange", "0"}, {"PageTitle", "Our documents"},
            {"vaultid0", ArchiveVault.Trim("{"c, "}"c)}, {"MimeTypes", New Dictionary(Of String, Object) From {{"txt", "text/plain"}}}}
        ' Using disposes the extra fixture when the test ends.
        Using extra As New SiteFixture(values)
            Dim s As WebSession = extra.NewSession()
            Assert.Contains("<title>Our documents</title>", s.GetPage("login.aspx").Body)
            Dim main As Page = s.SignIn("alice", "alice")
            Assert.Contains("rows=""80,*""", main.Body)
            Assert.Contains("cols=""300,*,150""", main.Body)
            Assert.Contains("rows=""55%,*""", main.Body)
            ' With MimeTypes holding only txt, the extension list shrinks to ".txt".
            Assert.Contains("g_szBrowserExtensions = "".txt""", s.GetPage("doclisting.aspx").Body)
            ' When AllowViewModeChange is "0", the viewmode=2 link disappears.
            Assert.DoesNotContain("viewmode=2", s.GetPage("searchpane.aspx").Body)
            ' vaultid0 maps to the archive vault: signing in with vaultid=0 skips the vault choice.
            Dim other As WebSession = extra.NewSession()
            ' With vaultid=0 the login page already knows the vault, so posting only the name and
            ' password lands on webaccess.aspx.
            Dim p As Page = other.PostBack(other.GetPage("login.aspx?vaultid=0"), New Dictionary(Of String, String) From {{"txtUserName", "alice"}, {"txtPassword", "alice"}, {"btnLogIn", "Log in"}})
            Assert.EndsWith("/webaccess.aspx", p.Url.AbsolutePath)
            Assert.Contains("Old projects", other.GetPage("explore.aspx").Body)
        End Using
    End Sub

    Public Const SampleVault As String = "{5A1D6C2E-0B7F-4E55-9C0A-3F1E2D4C5B01}"
    Public Const ArchiveVault As String = "{5A1D6C2E-0B7F-4E55-9C0A-3F1E2D4C5B02}"
End Class
