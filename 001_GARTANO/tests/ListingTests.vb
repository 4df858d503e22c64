Imports System.Text.RegularExpressions

''' <summary>The listing pane (doclisting.aspx): its listing kinds, the object operations it performs and the rules they rest on.</summary>
<Collection("site")>
Public Class ListingTests
    Private ReadOnly site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    ''' <summary>
    ''' Posts the form fields given as name, value pairs and returns only the response body.
    ''' </summary>
    Private Shared Function Post(s As WebSession, url As String, ParamArray pairs As String()) As String
        Return s.Post(url, Fields(pairs)).Body
    End Function

    Private Shared Function Search(s As WebSession, text As String, Optional searchIn As String = "metadata") As String
        ' The page searches metadata unless searchin is "filecontents", and file contents unless
        ' it is "metadata"; any other value, such as "both", searches both.
        Return Post(s, "doclisting.aspx", "quicksearch", text, "searchin", searchIn)
    End Function

    ''' <summary>The names of the listed rows (objects, files or folders), in order.</summary>
    Private Shared Function Names(body As String) As String()
        ' Each match fills only one of the two groups, either the listing link or the MFObj span,
        ' so joining both groups gives the name. Rows come back in page order.
        Return Regex.Matches(body, "<a href='javascript:;'>([^<]*)</a>|<span class=""MFObj"">([^<]*)</span>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value & m.Groups(2).Value).ToArray()
    End Function

    ''' <summary>The script values (arrObjVers, arrFileIDs, ...) of the row named name, keyed without "arr".</summary>
    Private Shared Function Row(body As String, name As String) As Dictionary(Of String, String)
        ' The row index is the number in the title_ id of the link with this exact name. The
        ' assertion stops the test at once when the name is not listed.
        Dim index As String = Regex.Match(body, "id='title_(\d+)' class='MFObj'><a href='javascript:;'>" & Regex.Escape(name) & "</a>").Groups(1).Value
        Assert.NotEqual("", index)
        ' Collects the script assignments arr<Key>[index]=value, with or without quotes. For
        ' example, arrIsSFD[3]="1"; gives IsSFD = "1".
        Return Regex.Matches(body, "arr(\w+)\[" & index & "\]=""?([^"";]*)""?;").Cast(Of Match)().ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value)
    End Function

    ''' <summary>Posts an operation on the row the way the listing's MFTaskPaneOperation does.</summary>
    Private Shared Function Operate(s As WebSession, operation As String, r As Dictionary(Of String, String), Optional fileName As String = "") As String
        ' Sends the fields of a task pane operation. The page reads fileid and filever only when
        ' fileid is numeric, so a row without a file leaves the file version unset.
        Return Post(s, "doclisting.aspx", "operation", operation, "objver", r("ObjVers"), "fileid", r("FileIDs"), "filever", r("FileVers"), "filename", fileName)
    End Function

    ''' <summary>The tv value explore.aspx gives the node labelled label.</summary>
    Private Shared Function TreeValue(tree As String, label As String) As String
        ' The \1 back-reference ties the _parent and _tv hidden inputs to the same node number.
        ' Group 2 is the tv value, or "" when the label is not found.
        Return Regex.Match(tree, Regex.Escape(label) & "</nobr></a><input type='hidden' name='hid_n(\d+)_parent'[^>]*><input type='hidden' name='hid_n\1_tv' value='(\d+)'").Groups(2).Value
    End Function

    <Fact>
    Public Sub ListingViewShowsItsObjects()
        ' A view without grouping levels lists objects by its own search conditions and those of
        ' every ancestor view.
        Dim body As String = Post(site.SignedIn(), "doclisting.aspx", "view", "102", "level", "0")
        Assert.Contains("Sales contract Acme.pdf", Names(body))
        Assert.DoesNotContain("Project plan.txt", Names(body))
    End Sub

    <Fact>
    Public Sub GroupingViewGivesFoldersThenTheObjectsOfTheChosenValues()
        Dim s As WebSession = site.SignedIn()
        ' Level 0 is below the view's level count, so the page lists the folder names of level 1
        ' instead of objects.
        Assert.Contains("Globex Ltd", Names(Post(s, "doclisting.aspx", "view", "101", "level", "0")))
        Dim customers As String = Post(s, "explore.aspx", "view", "101", "level", "0", "nodeid", "n1")
        Dim acme As String = TreeValue(customers, "Acme Corporation")
        ' With a value chosen at level 1, the page lists the next level's folders, here expected
        ' in case-insensitive order.
        Dim types As String() = Names(Post(s, "doclisting.aspx", "view", "101", "level", "1", "hidtv1", acme))
        Assert.Contains("Contract", types)
        Assert.Equal(types.OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase), types)
        Assert.DoesNotContain("Image", types)
        Dim globex As String = TreeValue(customers, "Globex Ltd")
        Dim minutes As String = TreeValue(Post(s, "explore.aspx", "view", "101", "level", "1", "nodeid", "n2", "tv1", globex), "Minutes")
        ' Level 2 is not below the level count, so the page adds the values chosen above to an
        ' equality condition on level 2's value taken from hidtv2, and lists objects.
        Dim objects As String() = Names(Post(s, "doclisting.aspx", "view", "101", "level", "2", "hidtv1", globex, "hidtv2", minutes))
        Assert.Contains("Meeting minutes March", objects)
        Assert.DoesNotContain("Meeting agenda.txt", objects)
    End Sub

    <Fact>
    Public Sub TraditionalFolderListsItsContents()
        Dim s As WebSession = site.SignedIn()
        Dim tree As String = s.GetPage("explore.aspx").Body
        ' View -1 is a traditional folder, whose id the page unserializes from hidtv0.
        Assert.Contains("Company logo.png", Names(Post(s, "doclisting.aspx", "view", "-1", "level", "0", "hidtv0", TreeValue(tree, "Archive"))))
        ' The no-results text appears when the rendered listing holds neither a title_ row nor an
        ' MFObj span.
        Assert.Contains("No results to display.", Post(s, "doclisting.aspx", "view", "-1", "level", "0", "hidtv0", TreeValue(tree, "Projects")))
    End Sub

    <Fact>
    Public Sub QuickSearchFindsInMetadataOrFileContents()
        Dim s As WebSession = site.SignedIn()
        Assert.Contains("Globex Ltd", Names(Search(s, "Globex")))
        ' "kickoff" is only in the file's contents, so the metadata-only search below misses it.
        Assert.Contains("Project plan.txt", Names(Search(s, "kickoff", "filecontents")))
        Assert.Contains("Project plan.txt", Names(Search(s, "kickoff", "both")))
        Assert.DoesNotContain("Project plan.txt", Names(Search(s, "kickoff")))
        ' A one-letter search finds more objects than the listing shows, which sets the
        ' more-results flag.
        Assert.Contains("Not all results are displayed.", Search(s, "e"))
    End Sub

    <Fact>
    Public Sub ListingsOfOneObject()
        Dim s As WebSession = site.SignedIn()
        Dim contract As String = Row(Search(s, "Sales contract Acme"), "Sales contract Acme.pdf")("ObjVers")
        Dim history As String = s.GetPage("doclisting.aspx?listing=history&objver=" & contract).Body
        ' Takes the last three version cells of the history listing; they must read 3, 2, 1.
        Assert.Equal({"3", "2", "1"}, Regex.Matches(history, "text-align:center;'>(\d+)</td>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).Reverse().Take(3).Reverse())
        Assert.Contains("Acme Corporation", Names(s.GetPage("doclisting.aspx?listing=relationships&objver=" & contract).Body))
        Dim package As String = Row(Search(s, "Acme contract package"), "Acme contract package")("ObjVers")
        Assert.Contains("Project plan.txt", Names(s.GetPage("doclisting.aspx?listing=members&objver=" & package).Body))
        Dim customer As String = Row(Search(s, "Acme Corporation"), "Acme Corporation")("ObjVers")
        Dim contacts As String() = Names(s.GetPage("doclisting.aspx?listing=subobjects&objver=" & customer).Body)
        Assert.Contains("Jane Doe", contacts)
        Assert.DoesNotContain("Peter Brown", contacts)
        Dim minutes As String = Row(Search(s, "Meeting minutes March"), "Meeting minutes March")("ObjVers")
        ' Any listing value the page does not name (here "files") lists the files of a multi-file
        ' document; latest=1 is passed on.
        Dim files As String() = Names(s.GetPage("doclisting.aspx?listing=files&latest=1&objver=" & minutes).Body)
        Assert.Contains("Minutes.txt", files)
        Assert.Contains("Attendees.htm", files)
    End Sub

    <Fact>
    Public Sub CheckOutThenUndoCheckOut()
        Dim s As WebSession = site.SignedIn()
        Dim body As String = Operate(s, "checkout", Row(Search(s, "Project plan"), "Project plan.txt"))
        ' After an operation the page lists the current condition again (here the search), so the
        ' row shows the new check-out state.
        Assert.Equal("1", Row(body, "Project plan.txt")("IsCheckedOutToMe"))
        Assert.Contains("<font color='green'>Checked out", body)
        ' The undo uses the ObjVers of the row as listed after check-out.
        body = Operate(s, "undocheckout", Row(body, "Project plan.txt"))
        Assert.Equal("0", Row(body, "Project plan.txt")("IsCheckedOutToMe"))
    End Sub

    <Fact>
    Public Sub DeleteObject()
        ' The deletion runs in the archive vault, so the sample vault the other tests read stays
        ' intact.
        Dim s As WebSession = site.SignedIn(GlobalTests.ArchiveVault)
        Dim folder As String = TreeValue(s.GetPage("explore.aspx").Body, "Old projects")
        Dim body As String = Post(s, "doclisting.aspx", "view", "-1", "level", "0", "hidtv0", folder)
        ' The page reads the object's information before removing it, then hands that version to
        ' the current condition and asks for the properties to be cleared.
        body = Operate(s, "delete", Row(body, "Annual report 2019.txt"))
        ' The folder held only this document, so the listing becomes empty.
        Assert.Empty(Names(body))
        Assert.DoesNotContain("Annual report 2019.txt", Names(Search(s, "Annual")))
    End Sub

    <Fact>
    Public Sub DeleteFromSearchListingAfterCheckOut()
        Dim s As WebSession = site.SignedIn()
        ' A unique title keeps reruns and other tests from matching the object.
        Dim title As String = "Deleted " & Guid.NewGuid().ToString("N")
        Dim p As Page = s.GetPage("editdocprops.aspx?objecttypeid=101")
        ' The title field's numeric prefix is taken from the form instead of being assumed.
        s.PostBack(p, Fields(Regex.Match(p.Body, "name=""(\d+_prop_0)""").Groups(1).Value, title, "dd_named_acl", "1", "button_ok", "OK"))
        Dim body As String = Operate(s, "checkout", Row(Search(s, title), title))
        body = Operate(s, "undocheckout", Row(body, title))
        Assert.DoesNotContain(title, Names(Operate(s, "delete", Row(body, title))))
    End Sub

    <Fact>
    Public Sub RenameFile()
        Dim s As WebSession = site.SignedIn()
        Dim body As String = Operate(s, "checkout", Row(Search(s, "Project plan"), "Project plan.txt"))
        ' The page splits the posted file name into a title and an extension before renaming.
        body = Operate(s, "renamefile", Row(body, "Project plan.txt"), "Plan renamed.txt")
        Assert.Contains("Plan renamed.txt", Names(Search(s, "Plan renamed")))
        ' Undoing the check-out discards the rename, so the old name is found again.
        Operate(s, "undocheckout", Row(Search(s, "Plan renamed"), "Plan renamed.txt"))
        Assert.Contains("Project plan.txt", Names(Search(s, "Project plan")))
    End Sub

    <Fact>
    Public Sub DeleteFile()
        Dim s As WebSession = site.SignedIn()
        Dim body As String = Operate(s, "checkout", Row(Search(s, "Meeting minutes March"), "Meeting minutes March"))
        body = Operate(s, "deletefile", Row(body, "Attendees.htm"))
        Assert.Contains("Minutes.txt", Names(body))
        Assert.DoesNotContain("Attendees.htm", Names(body))
        Assert.Contains("Attendees.htm", Names(Operate(s, "undocheckout", Row(body, "Meeting minutes March"))))
    End Sub

    <Fact>
    Public Sub ConvertSingleFileToMultiFileAndBack()
        Dim s As WebSession = site.SignedIn()
        Dim body As String = Operate(s, "checkout", Row(Search(s, "Project plan"), "Project plan.txt"))
        ' convertmfd sets single-file to False: the row now carries the title without an
        ' extension, and its file is listed under it.
        body = Operate(s, "convertmfd", Row(body, "Project plan.txt"))
        Assert.Equal("0", Row(body, "Project plan")("IsSFD"))
        Assert.Contains("Project plan.txt", Names(body))
        body = Operate(s, "convertsfd", Row(body, "Project plan"))
        Assert.Equal("1", Row(body, "Project plan.txt")("IsSFD"))
        Operate(s, "undocheckout", Row(body, "Project plan.txt"))
    End Sub

    <Fact>
    Public Sub ConvertToSingleFileRefusedWithTwoFiles()
        Dim s As WebSession = site.SignedIn()
        Dim body As String = Operate(s, "checkout", Row(Search(s, "Meeting minutes March"), "Meeting minutes March"))
        ' The body returned by the refused conversion is not checked; a plain GET lists the
        ' current condition again to find the row.
        Operate(s, "convertsfd", Row(body, "Meeting minutes March"))
        body = Operate(s, "undocheckout", Row(s.GetPage("doclisting.aspx").Body, "Meeting minutes March"))
        Assert.Equal("0", Row(body, "Meeting minutes March")("IsSFD"))
        ' Names containing a dot are the two files; both remain after the undo.
        Assert.Equal({"Attendees.htm", "Minutes.txt"}, Names(body).Where(Function(n) n.Contains(".")).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub SortingFlipsTheDirectionAndMarksTheColumn()
        Dim s As WebSession = site.SignedIn()
        Post(s, "doclisting.aspx", "view", "105", "level", "0")
        ' sortcolumn stores the column in the session and sets its direction on the current
        ' condition, which the listing below uses.
        Dim body As String = s.GetPage("doclisting.aspx?sortcolumn=0&sort=descending").Body
        Assert.Equal(Names(body).OrderByDescending(Function(n) n, StringComparer.OrdinalIgnoreCase), Names(body))
        ' The sorted column's header link offers the opposite direction and shows the active
        ' arrow.
        Assert.Contains("sortcolumn=0&sort=ascending'>Name</a><IMG alt='' src='Res/DescendingActive.bmp'", body)
        body = s.GetPage("doclisting.aspx?sortcolumn=0&sort=ascending").Body
        Assert.Equal(Names(body).OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase), Names(body))
        Assert.Contains("sortcolumn=0&sort=descending'>Name</a><IMG alt='' src='Res/AscendingActive.bmp'", body)
    End Sub

    <Fact>
    Public Sub BackPopsOneConditionAndRefreshKeepsIt()
        Dim s As WebSession = site.SignedIn()
        Dim contact As String = Row(Post(s, "doclisting.aspx", "view", "105", "level", "0"), "John Smith")("ObjVers")
        ' The test relies on the history and relationships listings both being pushed above the
        ' view listing.
        s.GetPage("doclisting.aspx?listing=history&objver=" & contact)
        Assert.Contains("Acme Corporation", Names(s.GetPage("doclisting.aspx?listing=relationships&objver=" & contact).Body))
        ' Back removes the relationships listing, leaving the history listing current, which still
        ' has a Back link.
        Dim body As String = s.GetPage("doclisting.aspx?back=1").Body
        Assert.Contains("javascript:MFResumeToPreviousListing();", body)
        Assert.DoesNotContain("Acme Corporation", Names(body))
        ' A request with no recognised field leaves the array as it is and lists its last
        ' condition again.
        Assert.Equal(Names(body), Names(s.GetPage("doclisting.aspx").Body))
        ' A second Back returns to the view listing, which has no Back link.
        body = s.GetPage("doclisting.aspx?back=1").Body
        Assert.DoesNotContain("javascript:MFResumeToPreviousListing();", body)
        Assert.Contains("Peter Brown", Names(body))
    End Sub

    <Fact>
    Public Sub QuickSearchWithinFolderKeepsTheFolderConditions()
        Dim s As WebSession = site.SignedIn()
        Dim acme As String = TreeValue(Post(s, "explore.aspx", "view", "101", "level", "0", "nodeid", "n1"), "Acme Corporation")
        Post(s, "doclisting.aspx", "view", "101", "level", "1", "hidtv1", acme)
        ' withinfolder=1 adds the current folder listing's search conditions to the quick search.
        Dim found As String() = Names(Post(s, "doclisting.aspx", "quicksearch", "a", "searchin", "metadata", "withinfolder", "1"))
        Assert.Contains("Project plan.txt", found)
        Assert.DoesNotContain("Meeting minutes March", found)
        Assert.DoesNotContain("Acme Corporation", found)
    End Sub

    <Fact>
    Public Sub ObjectChangedThroughSearchListingStaysInIt()
        Dim s As WebSession = site.SignedIn()
        ' The page tells the current search condition about the modified object, so the renamed
        ' file stays listed there although its new name no longer matches the search text.
        Operate(s, "renamefile", Row(Search(s, "Meeting agenda"), "Meeting agenda.txt"), "Agenda renamed.txt")
        Assert.Contains("Agenda renamed.txt", Names(s.GetPage("doclisting.aspx").Body))
        Assert.DoesNotContain("Agenda renamed.txt", Names(Search(s, "Meeting agenda")))
        ' Restores the file's name for the other tests.
        Operate(s, "renamefile", Row(Search(s, "Agenda renamed"), "Agenda renamed.txt"), "Meeting agenda.txt")
    End Sub

    <Fact>
    Public Sub ThumbnailsModePrintsTheThumbnailTable()
        Dim s As WebSession = site.SignedIn()
        Post(s, "doclisting.aspx", "view", "102", "level", "0")
        ' The view mode is changed by the query string before listing; mode 2 draws 128-pixel
        ' thumbnails.
        Dim body As String = s.GetPage("doclisting.aspx?viewmode=2").Body
        Assert.Contains("<img width='128px' height='128px' src='thumbnail.aspx?objtype=0&docid=2", body)
        Assert.Contains("var iViewMode = 2;", body)
        ' Mode 1 prints no thumbnail table.
        Assert.DoesNotContain("128px", s.GetPage("doclisting.aspx?viewmode=1").Body)
    End Sub
End Class
