Imports System.Text.RegularExpressions

''' <summary>The tree (explore.aspx with the tree view stand-in): the root, and branches loaded on demand as its client script requests them.</summary>
<Collection("site")>
Public Class TreeTests
    ''' <summary>
    ''' One site instance is shared by all tests of the "site" collection.
    ''' </summary>
    Private ReadOnly site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    ''' <summary>Posts the body the tree's script sends when node n&lt;id&gt; is expanded.</summary>
    Private Shared Function Expand(s As WebSession, tree As String, id As String, Optional tv As Dictionary(Of String, String) = Nothing) As String
        ' Rebuilds the request the tree script sends: the node's hidden view and level values plus
        ' nodeid n<id>. The tv argument adds level keys such as tv0 or tv1.
        Dim body As New Dictionary(Of String, String) From {{"view", Hidden(tree, id, "view")}, {"level", Hidden(tree, id, "level")}, {"nodeid", "n" & id}}
        If tv IsNot Nothing Then
            For Each pair In tv
                ' Add throws on a key that is already present, so tv must not repeat view, level
                ' or nodeid.
                body.Add(pair.Key, pair.Value)
            Next
        End If
        ' Returns the raw body, which holds the new child nodes and not a whole page.
        Return s.Post("explore.aspx", body).Body
    End Function

    Private Shared Function Hidden(tree As String, id As String, name As String) As String
        ' Reads the hidden input hid_n<id>_<name>. A missing input gives an empty string, because
        ' Groups(1) of a failed match is empty.
        Return Regex.Match(tree, "name='hid_n" & id & "_" & name & "' value='([^']*)'").Groups(1).Value
    End Function

    ''' <summary>The node id of the node labelled text.</summary>
    Private Shared Function NodeOf(tree As String, text As String) As String
        ' The label sits in nobr, optionally closed by the link of a listing view, and is followed
        ' by the node's hidden input. An absent label gives an empty string, which the tests use
        ' as "not found".
        Return Regex.Match(tree, "<nobr>" & Regex.Escape(text) & "</nobr>(?:</a>)?<input type='hidden' name='hid_n(\d+)_").Groups(1).Value
    End Function

    <Fact>
    Public Sub RootShowsTheVaultItsVisibleViewsAndTopFolders()
        Assert.Contains("log in again", site.NewSession().GetPage("explore.aspx").Body)
        ' Signed in through the vault choice, which names the vault (a vault given by GUID gets no name).
        Dim s As WebSession = site.NewSession()
        s.SignIn("alice", "alice")
        Dim tree As String = s.GetPage("explore.aspx").Body
        Assert.Contains("<script type=""text/javascript"" src=""./ob_tree.js""></script>", tree)
        Assert.Equal(200, s.GetPage("ob_tree.js").Status)
        Assert.Contains("Icons/Standard/vaultmounting.png"" alt=""""><span class=""ob_h"">Sample Vault", tree)
        For Each label In {"Documents by customer and type", "Contracts", "Customers and contacts", "My documents", "Projects", "Archive"}
            ' Each visible view and top folder must appear as a node.
            Assert.NotEqual("", NodeOf(tree, label))
        Next
        Assert.DoesNotContain("Checked out documents", tree)
        Assert.DoesNotContain("Project Alpha", tree)
        ' A listing view links to the listing, a folder view is plain text; only nodes with children get an expander.
        Assert.Contains("MFDocListing(" & NodeOf(tree, "Contracts") & ")", tree)
        Assert.DoesNotContain("MFDocListing(" & NodeOf(tree, "Customers and contacts") & ")", tree)
        Assert.Contains("ob_t_toggle(this, 'n" & NodeOf(tree, "Projects") & "', 'explore.aspx')", tree)
        Assert.DoesNotContain("ob_t_toggle(this, 'n" & NodeOf(tree, "Archive") & "'", tree)
    End Sub

    <Fact>
    Public Sub FolderViewAndTraditionalFolderExpandToTheirChildren()
        Dim s As WebSession = site.SignedIn(GlobalTests.SampleVault)
        Dim tree As String = s.GetPage("explore.aspx").Body
        Dim folderView As String = NodeOf(tree, "Customers and contacts")
        Dim views As String = Expand(s, tree, folderView)
        Assert.DoesNotContain("<html", views)
        ' Each child records its parent's node id in a hidden parent field.
        Assert.Equal("n" & folderView, Hidden(views, NodeOf(views, "Customers"), "parent"))
        Assert.NotEqual("", NodeOf(views, "Contact persons"))
        Dim projects As String = NodeOf(tree, "Projects")
        ' Expanding a top node sends tv0, taken from the node's hidden tv value. One level deeper
        ' uses tv1, as in GroupingViewExpandsLevelByLevel.
        Dim folders As String = Expand(s, tree, projects, New Dictionary(Of String, String) From {{"tv0", Hidden(tree, projects, "tv")}})
        ' Assert.Equal compares the sequences in order, so this also checks the order of the
        ' children.
        Assert.Equal({"Project Alpha", "Project Beta"}, Regex.Matches(folders, "<nobr>([^<]*)</nobr>").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
        ' Children of a top folder sit at level 1.
        Assert.Equal("1", Hidden(folders, NodeOf(folders, "Project Alpha"), "level"))
    End Sub

    <Fact>
    Public Sub GroupingViewExpandsLevelByLevel()
        Dim s As WebSession = site.SignedIn(GlobalTests.SampleVault)
        Dim tree As String = s.GetPage("explore.aspx").Body
        Dim customers As String = Expand(s, tree, NodeOf(tree, "Documents by customer and type"))
        Assert.Equal({"Acme Corporation", "Globex Ltd"}, Regex.Matches(customers, "<nobr>([^<]*)</nobr>").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
        Dim acme As String = NodeOf(customers, "Acme Corporation")
        Assert.Contains("ob_t_toggle(this, 'n" & acme & "', 'explore.aspx')", customers)
        Dim types As String = Expand(s, customers, acme, New Dictionary(Of String, String) From {{"tv1", Hidden(customers, acme, "tv")}})
        Assert.Equal({"Contract", "Plan"}, Regex.Matches(types, "<nobr>([^<]*)</nobr>").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
        ' The last level cannot be expanded further.
        Assert.DoesNotContain("ob_t_toggle", types)
    End Sub

    <Fact>
    Public Sub LevelWithoutValuesSaysNoResults()
        Dim s As WebSession = site.SignedIn(GlobalTests.ArchiveVault)
        Dim tree As String = s.GetPage("explore.aspx").Body
        ' In the archive vault, expanding this grouping view gives the no-results text instead of
        ' child nodes.
        Assert.Contains("No results to display.", Expand(s, tree, NodeOf(tree, "Documents by customer and type")))
    End Sub
End Class
