Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>The dialogs opened from the task pane (comments, workflow, user lists, password) and xmlinterface.aspx.</summary>
<Collection("site")>
Public Class DialogTests
    ''' <summary>
    ''' The shared fixture of the "site" collection; each test takes its sessions from it, so state
    ''' the tests change in a vault is seen by the other tests of the collection.
    ''' </summary>
    Private ReadOnly site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    ''' <summary>The serialized version (arrObjVers) of the document with this id, as the listing of a quick search gives it.</summary>
    Private Shared Function ObjVerOf(s As WebSession, title As String, id As Integer) As String
        ' Posts a metadata quick search on the title and returns the ObjVers value of the first
        ' listed row whose ObjIDs equals id and whose ObjTypes is "0". First throws when no row
        ' matches. The search also becomes the session's current listing condition, so this call
        ' replaces whatever listing the session had before.
        Return ListingRows(s.Post("doclisting.aspx", Fields("quicksearch", title, "searchin", "metadata")).Body).First(Function(r) r("ObjIDs") = CStr(id) AndAlso r("ObjTypes") = "0")("ObjVers")
    End Function

    Private Shared Function ClosesItself(p As Page) As Boolean
        ' A dialog counts as finished only when its body holds one of these two closing calls with
        ' the literal condition true; both the MFCloseDialog and the window.close forms are
        ' accepted.
        Return p.Body.Contains("if (true) MFCloseDialog(true);") OrElse p.Body.Contains("if (true) window.close();")
    End Function

    <Fact>
    Public Sub CommentIsAddedAndShownInTheHistory()
        Dim s As WebSession = site.SignedIn()
        ' Before anything is submitted, the comments dialog shows the object's title and must not
        ' close itself.
        Dim p As Page = s.GetPage("objectcomments.aspx?objver=" & ObjVerOf(s, "Company logo", 4))
        Assert.Contains("Company logo</title>", p.Body)
        Assert.False(ClosesItself(p))
        ' PostBack submits the form of p with these fields set. The ampersand is sent raw, and the
        ' history read below must show it encoded as &amp;.
        p = s.PostBack(p, New Dictionary(Of String, String) From {{"txtNewComment", "Colours & shapes checked"}, {"btnSubmit", "OK"}})
        Assert.True(ClosesItself(p))
        p = s.GetPage("objectcomments.aspx?objver=" & ObjVerOf(s, "Company logo", 4))
        ' The new comment follows its author's name in parentheses, with a line break on each
        ' side.
        Assert.Contains("(Alice Anderson)<br>Colours &amp; shapes checked<br>", p.Body)
        ' A read-only user sees the history without the submit button.
        Dim bob As WebSession = site.NewSession()
        ' The second user fetches the version string through its own quick search, because each
        ' session keeps its own listing conditions.
        bob.SignIn("bob", "bob", GlobalTests.SampleVault)
        p = bob.GetPage("objectcomments.aspx?objver=" & ObjVerOf(bob, "Company logo", 4))
        Assert.Contains("Colours &amp; shapes checked", p.Body)
        Assert.DoesNotContain("btnSubmit", p.Body)
    End Sub

    <Fact>
    Public Sub WorkflowStateChangesWithAComment()
        Dim s As WebSession = site.SignedIn()
        Dim p As Page = s.GetPage("objectworkflow.aspx?objver=" & ObjVerOf(s, "Meeting minutes March", 3))
        ' Before the change, the document's current workflow is the preselected option.
        Assert.Contains("<option selected=""selected"" value=""2"">Document review</option>", p.Body)
        ' Choosing another workflow posts back and lists its states.
        Dim other As Page = s.PostBack(p, New Dictionary(Of String, String) From {{"__EVENTTARGET", "ddWorkflow"}, {"ddWorkflow", "1"}})
        Assert.Contains(">Draft</option>", other.Body)
        ' The state change posts back from the original page p, not from other, so it submits the
        ' form as first loaded, with only these fields replaced.
        p = s.PostBack(p, New Dictionary(Of String, String) From {{"ddState", "22"}, {"txtComment", "Checked in the meeting"}, {"btnSubmit", "OK"}})
        Assert.True(ClosesItself(p))
        Dim props As String = s.GetPage("docprops.aspx?objver=" & ObjVerOf(s, "Meeting minutes March", 3)).Body
        ' On the properties page the "State:" label cell is followed by the value cell; the
        ' pattern allows any attributes and label text between them.
        Assert.Matches("State:[^<]*</nobr></td><td[^>]*>Reviewed<", props)
        Assert.Contains("Checked in the meeting", props)
    End Sub

    <Fact>
    Public Sub UserListsShowTheGivenUsersAndOfferTheOthers()
        Dim s As WebSession = site.SignedIn()
        ' The monitoring parameter gives user ids separated by a colon; the select must list
        ' exactly these two users, in this order.
        Dim p As String = s.GetPage("objectmonitoring.aspx?monitoring=1:3").Body
        Assert.Contains("<option value=""1"">Alice Anderson</option><option value=""3"">Carol Clark</option></select>", p)
        Assert.DoesNotContain("Bob Baker", p)
        Assert.Contains("name=""btnOK""", p)
        ' With readonly=true the page leaves out the OK button.
        Assert.DoesNotContain("name=""btnOK""", s.GetPage("objectmonitoring.aspx?monitoring=1&readonly=true").Body)
        ' With the same ids as a filter, addusers.aspx offers only the users not in the list.
        p = s.GetPage("addusers.aspx?filter=1:3").Body
        Assert.Contains(">Bob Baker</option>", p)
        Assert.Contains(">Erin External</option>", p)
        Assert.DoesNotContain("Alice Anderson", p)
        Assert.DoesNotContain("Carol Clark", p)
    End Sub

    Private Shared Function ChangePassword(s As WebSession, oldPassword As String, new1 As String, new2 As String) As Page
        ' Loads the change-password dialog and posts the old password, the new one and its
        ' confirmation; the page returned is the dialog after the submit.
        Return s.PostBack(s.GetPage("changepassword.aspx"), New Dictionary(Of String, String) From {
            {"txtOldPassword", oldPassword}, {"txtNewPassword1", new1}, {"txtNewPassword2", new2}, {"btnOk", "OK"}})
    End Function

    Private Shared Function SignsIn(s As WebSession, user As String, password As String) As Boolean
        ' A sign-in counts as successful only when the final address, after redirects, ends at
        ' webaccess.aspx.
        Return s.SignIn(user, password, GlobalTests.SampleVault).Url.AbsolutePath.EndsWith("/webaccess.aspx")
    End Function

    <Fact>
    Public Sub PasswordIsChangedAndTheNewOneSignsIn()
        Dim s As WebSession = site.NewSession()
        Assert.True(SignsIn(s, "erin", "erin"))
        Assert.True(ClosesItself(ChangePassword(s, "erin", "erin-2", "erin-2")))
        ' Finally puts the old password back even when an assertion fails, so the other tests and
        ' later runs can still sign in as this user.
        Try
            Assert.True(SignsIn(site.NewSession(), "erin", "erin-2"))
            ' Each attempt uses a fresh session, so no earlier sign-in carries over.
            Assert.False(SignsIn(site.NewSession(), "erin", "erin"))
        Finally
            ChangePassword(s, "erin-2", "erin", "erin")
        End Try
    End Sub

    <Fact>
    Public Sub WrongOldPasswordAndMismatchingNewOnesAreRefused()
        Dim s As WebSession = site.NewSession()
        Assert.True(SignsIn(s, "erin", "erin"))
        ' The two new passwords differ, so the dialog stays open and shows a non-empty error
        ' message.
        Dim p As Page = ChangePassword(s, "erin", "erin-3", "erin-4")
        Assert.False(ClosesItself(p))
        Assert.Matches("id=""errorMessage""[^>]*>[^<]+</div>", p.Body)
        ' A wrong old password is refused even when both new ones match.
        Assert.False(ClosesItself(ChangePassword(s, "wrong", "erin-3", "erin-3")))
        ' Neither refused attempt changed the password.
        Assert.False(SignsIn(site.NewSession(), "erin", "erin-3"))
        Assert.True(SignsIn(site.NewSession(), "erin", "erin"))
    End Sub

    <Fact>
    Public Sub XmlInterfaceSignsInSearchesAndGivesProperties()
        Dim s As WebSession = site.NewSession()
        ' Before any sign-in, a properties request returns an XML error document, still served as
        ' text/xml.
        Dim p As Page = s.GetPage("xmlinterface.aspx?task=properties&objtype=0&objid=1&objver=2")
        Assert.StartsWith("<?xml version='1.0'?><error><description>", p.Body)
        Assert.Contains("text/xml", p.Headers("Content-Type"))
        ' The password is taken from a posted form only, not from the address.
        p = s.GetPage("xmlinterface.aspx?task=login&username=alice&password=alice&vault=" & WebUtility.UrlEncode(GlobalTests.SampleVault))
        Assert.Contains("<error>", p.Body)
        ' The same credentials posted as form fields are accepted.
        p = s.Post("xmlinterface.aspx", Fields("task", "login", "username", "alice", "password", "alice", "vault", GlobalTests.SampleVault))
        Assert.DoesNotContain("<error>", p.Body)
        ' Plain text searches the titles: the plan is found, the logo is not.
        p = s.GetPage("xmlinterface.aspx?task=search&searchstring=" & WebUtility.UrlEncode("Project plan"))
        Assert.Contains("Project plan", p.Body)
        Assert.DoesNotContain("Company logo", p.Body)
        ' The search string may itself be an XML list of conditions; this one must find the
        ' contract document and not the plan.
        p = s.GetPage("xmlinterface.aspx?task=search&searchstring=" & WebUtility.UrlEncode("<conds><cond on=""pd:100"" dt=""9"" value=""10""/></conds>"))
        Assert.Contains("title=""Sales contract Acme""", p.Body)
        Assert.DoesNotContain("Project plan", p.Body)
        ' After the sign-in, the request that failed at the start returns the document's
        ' properties.
        p = s.GetPage("xmlinterface.aspx?task=properties&objtype=0&objid=1&objver=2")
        Assert.Contains("Plan of the Alpha project.", p.Body)
        Assert.Contains("text/xml", p.Headers("Content-Type"))
    End Sub
End Class
