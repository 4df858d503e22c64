Imports System.Text.RegularExpressions

''' <summary>Sign-in, vault choice, sign-in required and the main window (login, selectvault, relogin, webaccess, taskpane, searchpane).</summary>
<Collection("site")>
Public Class SignInTests
    ''' <summary>
    ''' The same shared fixture as the other classes in the "site" collection.
    ''' </summary>
    Private ReadOnly site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    <Fact>
    Public Sub VaultUserSignsInToTheMainWindowWithItsFivePanes()
        ' A new session is not yet signed in, unlike one from SignedIn.
        Dim s As WebSession = site.NewSession()
        ' The login image comes from the icon dictionary (Helper.StoreIconInfo).
        Assert.Contains("<img src=""Icons/Standard/login.png""", s.GetPage("login.aspx").Body)
        ' With no vault given, SignIn takes the first vault offered on the vault choice.
        Dim main As Page = s.SignIn("alice", "alice")
        Assert.EndsWith("/webaccess.aspx", main.Url.AbsolutePath)
        ' Each entry holds a frame's name and its src with the attribute text between them, so one
        ' Contains checks both.
        For Each frame In {"search"" src=""searchpane.aspx", "explore"" src=""explore.aspx", "listing"" src=""doclisting.aspx",
                           "properties"" src=""docprops.aspx", "taskpane"" src=""taskpane.aspx"}
            Assert.Contains("<frame name=""" & frame & """", main.Body)
        Next
        Assert.Contains("Sample Vault", s.GetPage("explore.aspx").Body)
    End Sub

    <Fact>
    Public Sub WindowsUserSignsInWithADomain()
        Dim s As WebSession = site.NewSession()
        Dim login As Page = s.GetPage("login.aspx")
        Assert.DoesNotContain("txtDomain", login.Body)
        ' Ticking the box posts back and shows the domain field.
        Assert.Contains("name=""txtDomain""", s.PostBack(login, Fields("chkWindowsUser", "on", "__EVENTTARGET", "chkWindowsUser")).Body)
        ' A separate, fresh session makes the full Windows sign-in.
        Assert.EndsWith("/webaccess.aspx", site.NewSession().SignInWindowsUser("carol", "carol", "CONTOSO").Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub WrongPasswordShowsTheAuthenticationError()
        Dim p As Page = site.NewSession().SignIn("alice", "wrong")
        Assert.Contains("Authentication failed", p.Body)
        Assert.Contains("Show details", p.Body)
        ' Text from the address in an error's message is shown as text.
        Dim s As WebSession = site.SignedIn()
        ' %26 arrives as & in objver; the failed request's message is shown HTML-encoded on the
        ' error page.
        s.GetPage("docprops.aspx?objver=a%26b")
        Assert.Contains("a&amp;b", s.GetPage("showerror.aspx").Body)
    End Sub

    <Fact>
    Public Sub VaultChoiceListsTheVaultsAndAGivenVaultSkipsIt()
        Dim s As WebSession = site.NewSession()
        ' Without a vault in the address, sign-in stops at the vault choice.
        Dim choice As Page = s.PostBack(s.GetPage("login.aspx"), Fields("txtUserName", "alice", "txtPassword", "alice", "btnLogIn", "Log in"))
        Assert.EndsWith("/selectvault.aspx", choice.Url.AbsolutePath)
        ' The labels of the rb_N radio buttons, in page order.
        Assert.Equal({"Sample Vault", "Archive Vault", "Express Vault"}, Regex.Matches(choice.Body, "<label for=""rb_\d"">([^<]*)</label>").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
        ' Posting the Archive Vault's id as the rb value signs in to that vault.
        Assert.EndsWith("/webaccess.aspx", s.PostBack(choice, Fields("rb", GlobalTests.ArchiveVault, "btnLogIn", "Log in")).Url.AbsolutePath)
        Assert.Contains("Archive Vault", s.GetPage("explore.aspx").Body)

        Dim direct As WebSession = site.NewSession()
        ' A vault given in the login address skips the choice.
        Assert.EndsWith("/webaccess.aspx", direct.SignIn("alice", "alice", GlobalTests.ArchiveVault).Url.AbsolutePath)
        Assert.Contains("Old projects", direct.GetPage("explore.aspx").Body)
    End Sub

    <Fact>
    Public Sub UnknownAndExpressVaultsShowTheirErrors()
        Assert.Contains("The vault is unknown", site.NewSession().SignIn("alice", "alice", "{5A1D6C2E-0B7F-4E55-9C0A-3F1E2D4C5B09}").Body)
        Assert.Contains("Express edition", site.NewSession().SignIn("alice", "alice", "{5A1D6C2E-0B7F-4E55-9C0A-3F1E2D4C5B03}").Body)
    End Sub

    <Fact>
    Public Sub SignInRequiredKeepsTheTarget()
        Dim s As WebSession = site.NewSession()
        Dim p As Page = s.GetPage("webaccess.aspx")
        ' An unsigned request is sent to relogin, which points the browser back to login.aspx.
        Assert.EndsWith("/relogin.aspx", p.Url.AbsolutePath)
        Assert.Contains("new Boolean( 1 )", p.Body)
        Assert.Contains("top.location.href = 'login.aspx';", p.Body)
        ' For openfile the relogin carries notify=false and keeps the target, with the vault's
        ' braces percent-encoded as %7b and %7d.
        p = s.GetPage("openfile.aspx?vault=" & GlobalTests.SampleVault & "&docid=3&fileid=4")
        Assert.Contains("notify=false", p.Url.Query)
        Assert.Contains("new Boolean( null )", p.Body)
        Assert.Matches("top.location.href = 'login.aspx\?vault=%7b5A1D6C2E-[-0-9A-F]+%7d&docid=3&fileid=4';", p.Body)
    End Sub

    <Fact>
    Public Sub SiteKeySignsInByItself()
        ' A separate site built from these values; Using disposes it when the test ends.
        Dim values As New Dictionary(Of String, Object) From {{"UserName", "alice"}, {"Password", "alice"}, {"Vault", GlobalTests.ArchiveVault}}
        Using extra As New SiteFixture(values)
            Dim s As WebSession = extra.NewSession()
            ' With the values set, login.aspx goes straight on to the main window.
            Assert.EndsWith("/webaccess.aspx", s.GetPage("login.aspx").Url.AbsolutePath)
            Assert.Contains("Archive Vault", s.GetPage("explore.aspx").Body)
        End Using
    End Sub

    <Fact>
    Public Sub TaskPaneOffersNewObjectsOnlyToUsersWhoMayAdd()
        Dim s As WebSession = site.SignedIn()
        Dim pane As String = s.GetPage("taskpane.aspx").Body
        ' Each MFNewObject call's two numbers, in order; three new-object entries are offered.
        Assert.Equal({"0, 1", "101, 0", "102, 0"}, Regex.Matches(pane, "MFNewObject\((\d+, \d) \)").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
        Assert.Contains("id=""mi_checkout""", pane)
        Dim bob As WebSession = site.NewSession()
        bob.SignIn("bob", "bob", GlobalTests.SampleVault)
        ' Bob's pane carries no type icons, so it offers no new objects.
        Assert.DoesNotContain("objecttypeicon.aspx", bob.GetPage("taskpane.aspx").Body)
    End Sub

    <Fact>
    Public Sub SearchPaneRendersItsOptions()
        Dim s As WebSession = site.SignedIn()
        Dim pane As String = s.GetPage("searchpane.aspx").Body
        ' The search form posts to doclisting.aspx into the listing frame.
        Assert.Contains("action=""doclisting.aspx"" target=""listing""", pane)
        For Each expected In {"name=""quicksearch""", "value=""metadata"" checked", "value=""filecontents""", "value=""both""", "name=""withinfolder"""}
            Assert.Contains(expected, pane)
        Next
        Assert.Contains("doclisting.aspx?viewmode=1", pane)
    End Sub
End Class
