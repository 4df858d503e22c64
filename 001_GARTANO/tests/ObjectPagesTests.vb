Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>Object and file pages: properties pane, new objects, property editor, check-in, files,
''' open, thumbnails and icons, driven as the browser drives them.</summary>
<Collection("site")>
Public Class ObjectPagesTests
    ''' <summary>
    ''' The fixture shared by the "site" collection, handed in by xUnit, so the tests here work on
    ''' one site whose objects persist between tests; tests that create objects give them Unique
    ''' titles so their searches find only their own rows.
    ''' </summary>
    Private ReadOnly site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    <Fact>
    Public Sub PropertiesPaneShowsTheObject()
        Dim s As WebSession = site.SignedIn()
        ' The quick search can list more than one row for the text, so the first row whose
        ' ObjTypes is "0" is taken and its ObjVers addresses the properties pane.
        Dim body As String = s.GetPage("docprops.aspx?objver=" & Find(s, "Sales contract Acme").First(Function(r) r("ObjTypes") = "0")("ObjVers")).Body
        Assert.Contains("<b>Sales contract Acme</b><br>Contract", body)
        ' The label cell ends in three non-breaking spaces and the value cell's attributes are not
        ' fixed, so a pattern checks the value beside its label.
        Assert.Matches("Customer:&nbsp;&nbsp;&nbsp;</nobr></td><td[^>]*>Acme Corporation<", body)
        ' A lookup with several values is shown as one text, joined by "; ".
        Assert.Contains(">John Smith; Jane Doe<", body)
        ' Hyperlink and e-mail properties become links.
        Assert.Contains("<a href='http://www.acme.example' target='_blank'>", s.GetPage("docprops.aspx?objver=" & Find(s, "Acme Corporation").First(Function(r) r("ObjTypes") = "101")("ObjVers")).Body)
        Assert.Contains("<a href='mailto:john.smith@acme.example'", s.GetPage("docprops.aspx?objver=" & Find(s, "John Smith").First(Function(r) r("ObjTypes") = "102")("ObjVers")).Body)
    End Sub

    <Fact>
    Public Sub NewSingleFileDocumentIsCheckedIn()
        Dim s As WebSession = site.SignedIn()
        ' A fresh title, so the search below returns exactly this object's rows.
        Dim title As String = Unique("Single")
        Dim p As Page = NewDocument(s, "draft.txt", "one file")
        Assert.Contains("draft.txt", p.Body)
        ' The editor reached after the upload step offers immediate check-in already ticked.
        Assert.Contains("checked=""checked""", Regex.Match(p.Body, "<input[^>]*m_cboxCheckinImmediately[^>]*>").Value)
        ' The class is chosen by a postback before any field name is read, because control names
        ' are renumbered on every response.
        p = ChooseClass(s, p, "0")
        ' The title's control name comes from the page the class change returned; dd_named_acl is
        ' the permissions choice, which PermissionsChoiceApplied shows is required.
        p = s.PostBack(p, Fields(Field(p, 0), title, "dd_named_acl", "1", "button_ok", "OK"))
        ' A save answers with a script whose condition holds two literal flags; a new object
        ' renders them in this order, while the edit in EditingAnObjectMakesANewVersion expects
        ' them swapped.
        Assert.Contains("if (0 == 1 || 1 == 1)", p.Body)
        Dim rows = Find(s, title)
        Assert.Single(rows)
        ' A single-file document lists as one row: IsSFD "1", not checked out, and the file
        ' renamed to the title with the uploaded extension kept, so draft.txt becomes title &
        ' ".txt".
        Assert.Equal({"1", "0", title & ".txt"}, {rows(0)("IsSFD"), rows(0)("IsCheckedOutToMe"), rows(0)("FileNames")})
        Assert.Equal("one file", Open(s, rows(0)).Body)
    End Sub

    <Fact>
    Public Sub NewMultiFileDocumentWithClassAndRequiredProperties()
        Dim s As WebSession = site.SignedIn()
        Dim title As String = Unique("Multi")
        ' Two uploads make a multi-file document; class "10" is chosen on the editor that
        ' NewDocument returns.
        Dim p As Page = ChooseClass(s, NewDocument(s, "a.txt", "first", "b.htm", "<p>second</p>"), "10")
        ' Property 1010 is required by this class; without it the save is refused, as
        ' RequiredAndInvalidValuesAreRefused checks.
        p = s.PostBack(p, Fields(Field(p, 0), title, Field(p, 1010), "2", "button_ok", "OK"))
        Dim rows = Find(s, title)
        ' The object row comes first, then one row per file in upload order; the object row
        ' contributes IsSFD and each file row its name, giving {"0", "a.txt", "b.htm"}.
        Assert.Equal({"0", "a.txt", "b.htm"}, rows.Select(Function(r) If(r("IsFile") = "0", r("IsSFD"), r("FileNames"))).ToArray())
        ' rows(2) is the second file, b.htm.
        Assert.Equal("<p>second</p>", Open(s, rows(2)).Body)
        ' The pane is read from the object row's version, not from a file row.
        Dim props As String = s.GetPage("docprops.aspx?objver=" & rows(0)("ObjVers")).Body
        Assert.Contains("<br>Contract&nbsp;", props)
        Assert.Contains(">Globex Ltd<", props)
        ' The automatic number's read-only box posts "<automatic>" back; the saved object has its number.
        Assert.Matches("Contract number:&nbsp;&nbsp;&nbsp;</nobr></td><td[^>]*>\d+<", props)
    End Sub

    <Fact>
    Public Sub NewObjectOfTypeWithoutFiles()
        Dim s As WebSession = site.SignedIn()
        Dim title As String = Unique("Customer")
        ' The type has one class, which is chosen at once; it has no files and no file choice.
        Dim p As Page = s.GetPage("editdocprops.aspx?objecttypeid=101")
        Assert.Contains("<title>New - Customer</title>", p.Body)
        ' The type's only class is preselected in the class list.
        Assert.Contains("selected=""selected"" value=""101""", p.Body)
        Assert.DoesNotContain("name=""prop_22""", p.Body)
        p = s.PostBack(p, Fields(Field(p, 0), title, "dd_named_acl", "1", "button_ok", "OK"))
        Dim row = Find(s, title).Single()
        ' An object of this type has no files and is saved without being left checked out.
        Assert.Equal({"101", "0", "0"}, {row("ObjTypes"), row("CanHaveFiles"), row("IsCheckedOutToMe")})
    End Sub

    <Fact>
    Public Sub EveryPropertyKindIsSavedAndShownAgain()
        Dim s As WebSession = site.SignedIn()
        Dim title As String = Unique("Kinds")
        ' Class "11", then five further properties added one postback at a time through the task
        ' and taskparam fields, the same posts the page's script sends.
        Dim p As Page = ChooseClass(s, s.GetPage("editdocprops.aspx?objecttypeid=0"), "11")
        For Each pd In {1001, 1003, 1006, 1009, 1011}
            p = s.PostBack(p, Fields("task", "addproperty", "taskparam", CStr(pd)))
        Next
        ' Choosing lookup 1010 posts back through __EVENTTARGET; the value map is built only after
        ' this, since the response renumbers every control.
        p = s.PostBack(p, Fields(Field(p, 1010), "1", "__EVENTTARGET", Field(p, 1010)))
        Dim values As New Dictionary(Of Integer, String) From {
            {0, title}, {1019, "a note"}, {1001, "line one" & vbCrLf & "line two"}, {1004, "42"}, {1005, "9876543210123"},
            {1006, "12.75"}, {1003, "3/15/2024"}, {1007, "2:30:00 PM"}, {1008, "3/12/2024 4:00:00 PM"}, {1009, "1"}, {1014, "3"},
            {1020, "133548048000000000"}}
        ' Each property id is turned into its current control name; id 0 is the title.
        Dim posted = values.ToDictionary(Function(v) Field(p, v.Key), Function(v) v.Value)
        ' Property 1011 renders numbered slots; only the first slot "_0" is filled, with item "2".
        posted(Field(p, 1011, "_0")) = "2"
        posted("dd_named_acl") = "1"
        posted("button_ok") = "OK"
        ' The new-object close script in the response shows that the save was accepted.
        Assert.Contains("if (0 == 1 || 1 == 1)", s.PostBack(p, posted).Body)
        Dim props As String = s.GetPage("docprops.aspx?objver=" & Find(s, title)(0)("ObjVers")).Body
        ' The pane reformats some values: CrLf in the multi-line text becomes <br>, times show in
        ' 24-hour form (2:30:00 PM as 14:30:00, 4:00:00 PM as 16:00:00), the yes/no "1" shows as
        ' Yes, lookups show by name, and the large raw number comes back unchanged.
        For Each shown In {">a note<", ">line one<br>line two<", ">42<", ">9876543210123<", ">12.75<", ">3/15/2024<", ">14:30:00<",
                           ">3/12/2024 16:00:00<", "Approved:&nbsp;&nbsp;&nbsp;</nobr></td><td class='MFPropPaneTextBlack' align='left'>Yes<",
                           ">Minutes<", ">133548048000000000<", ">Acme Corporation<", ">Jane Doe<"}
            Assert.Contains(shown, props)
        Next
    End Sub

    <Fact>
    Public Sub EditingAnObjectMakesANewVersion()
        Dim s As WebSession = site.SignedIn()
        Dim title As String = Unique("Edited")
        Dim p As Page = s.GetPage("editdocprops.aspx?objecttypeid=101")
        ' The response is not read; the search below shows that the object exists.
        s.PostBack(p, Fields(Field(p, 0), title, "dd_named_acl", "1", "button_ok", "OK"))
        Dim first = Find(s, title).Single()
        ' Opening the editor by an existing ObjVers makes it an edit, which has no check-in box.
        p = s.GetPage("editdocprops.aspx?objver=" & first("ObjVers"))
        Assert.Contains("<title>Properties - " & title & "</title>", p.Body)
        Assert.DoesNotContain("m_cboxCheckinImmediately", p.Body)
        ' Only the title changes; unlike a new object, no permissions choice is posted.
        p = s.PostBack(p, Fields(Field(p, 0), title & " v2", "button_ok", "OK"))
        Assert.Contains("if (1 == 1 || 0 == 1)", p.Body)
        Dim body As String = s.GetPage("docprops.aspx?objver=" & Find(s, title & " v2").Single()("ObjVers")).Body
        ' The same ObjIDs at version 2 shows the edit made a new version of the same object rather
        ' than a new object.
        Assert.Contains("ID " & first("ObjIDs") & ", Version 2", body)
    End Sub

    <Fact>
    Public Sub CheckInWithAReplacedAndAnAddedFile()
        Dim s As WebSession = site.SignedIn()
        ' a.txt ("aaa") and b.txt ("bbb"), left checked out.
        Dim title As String = CreateCheckedOut(s, "Checkin")
        ' Find(...)(0) is the object row; the check-in page is addressed by its version.
        Dim p As Page = s.GetPage("checkin.aspx?objver=" & Find(s, title)(0)("ObjVers"))
        Assert.Contains("<title>Check in</title>", p.Body)
        ' The first Replace link belongs to a.txt; the response shows the replace notice and the
        ' upload box.
        p = Command(s, p, "Replace", 0)
        Assert.Contains("The file a.txt will be replaced.", p.Body)
        ' The inner Upload fills the replace box, because Upload skips "Add files" while that box
        ' shows; the outer one enters Add files mode for c.txt.
        p = Upload(s, Upload(s, p, "new.pdf", "%PDF replaced"), "c.txt", "added")
        p = s.PostBack(p, Fields("m_FileUpload$m_btnOK", "Check in"))
        Assert.Contains("if (1 == 1) MFRefreshListing();", p.Body)
        ' Skip(1) drops the object row so that only file rows remain.
        Dim rows = Find(s, title).Skip(1).ToList()
        ' The replacement keeps a.txt's title but takes the .pdf extension; b.txt is untouched and
        ' c.txt is added last.
        Assert.Equal({"a.pdf", "b.txt", "c.txt"}, rows.Select(Function(r) r("FileNames")).ToArray())
        ' Check-in clears the checkout on every file row.
        Assert.All(rows, Sub(r) Assert.Equal("0", r("IsCheckedOutToMe")))
        Assert.Equal({"%PDF replaced", "bbb", "added"}, rows.Select(Function(r) Open(s, r).Body).ToArray())
    End Sub

    <Fact>
    Public Sub ModifyFilesAddsRenamesAndRemoves()
        Dim s As WebSession = site.SignedIn()
        Dim title As String = CreateCheckedOut(s, "Modify")
        ' c.txt is uploaded first, so three files are listed before anything is removed.
        Dim p As Page = Upload(s, s.GetPage("ModifyFiles.aspx?objver=" & Find(s, title)(0)("ObjVers")), "c.txt", "ccc")
        ' Index 1 is b.txt's Remove link.
        Dim removed As Page = Command(s, p, "Remove", 1)
        Assert.DoesNotContain("b.txt", removed.Body)
        ' The same post sent again (a browser's refresh) removes nothing more.
        Assert.Contains("c.txt", Command(s, p, "Remove", 1).Body)
        ' A replacement of another type renames the file: its title stays, its extension changes.
        p = Upload(s, Command(s, removed, "Replace", 0), "other.htm", "<p>a</p>")
        Assert.Contains("if (1 == 1) MFRefreshListing();", s.PostBack(p, Fields("m_FileUpload$m_btnOK", "OK")).Body)
        Dim rows = Find(s, title).Skip(1).ToList()
        Assert.Equal({"a.htm", "c.txt"}, rows.Select(Function(r) r("FileNames")).ToArray())
        Assert.Equal({"<p>a</p>", "ccc"}, rows.Select(Function(r) Open(s, r).Body).ToArray())
        ' Saving modified files leaves the object checked out, unlike check-in.
        Assert.Equal("1", rows(0)("IsCheckedOutToMe"))
    End Sub

    <Fact>
    Public Sub ReplacingTheContentOfOneFile()
        Dim s As WebSession = site.SignedIn()
        Dim title As String = CreateCheckedOut(s, "Replace")
        ' Row 1 is the first file row, a.txt; its FileIDs and FileVers pick the file to replace.
        Dim row = Find(s, title)(1)
        Dim p As Page = s.GetPage("uploadfile.aspx?objver=" & row("ObjVers") & "&fileid=" & row("FileIDs") & "&filever=" & row("FileVers"))
        ' Each call posts btnUpdate from the same page p, with the content as a multipart field
        ' named "fileupload"; the uploaded name new.txt does not rename the file, as the check
        ' below shows.
        Dim upload = Function(content As String) s.PostBack(p, Fields("btnUpdate", "Update"), New Dictionary(Of String, (FileName As String, Content As Byte())) From {{"fileupload", ("new.txt", Encoding.UTF8.GetBytes(content))}})
        ' An empty file is refused with its text; the window stays open.
        Assert.Contains("if (true) alert('The file you want to upload is empty.", upload("").Body)
        ' A non-empty upload is accepted and answered with a different script.
        Assert.Contains("if (true) {", upload("replaced content").Body)
        row = Find(s, title)(1)
        ' The name stays a.txt because the replacement carries the same extension.
        Assert.Equal("a.txt", row("FileNames"))
        Assert.Equal("replaced content", Open(s, row).Body)
    End Sub

    <Fact>
    Public Sub OpeningAFileAsAttachmentAndInline()
        Dim s As WebSession = site.SignedIn()
        ' Single fails unless exactly one row of the object names Attendees.htm.
        Dim htm = Find(s, "Meeting minutes March").Single(Function(r) r("FileNames") = "Attendees.htm")
        ' showopendialog=0 makes the file come back inline rather than as an attachment.
        Dim p As Page = s.GetPage("openfile.aspx?objver=" & htm("ObjVers") & "&fileid=" & htm("FileIDs") & "&showopendialog=0")
        Assert.Equal({"text/html", "inline; filename=Attendees.htm"}, {p.Headers("Content-Type"), p.Headers("Content-Disposition")})
        Assert.Contains("<h1>Attendees</h1>", p.Body)
        ' The hyperlink form: vault, document and file id only.
        Dim pdf = Find(s, "Sales contract Acme").First(Function(r) r("ObjTypes") = "0")
        ' The hyperlink form names vault, document and file only; the answer is an attachment
        ' named after the object's title, percent-encoded, so spaces become %20.
        p = s.GetPage("openfile.aspx?vaultid=0&docid=" & pdf("ObjIDs") & "&fileid=" & pdf("FileIDs"))
        Assert.Equal({"application/pdf", "attachment; filename=Sales%20contract%20Acme.pdf"}, {p.Headers("Content-Type"), p.Headers("Content-Disposition")})
        Assert.StartsWith("%PDF", p.Body)
    End Sub

    <Fact>
    Public Sub ThumbnailOfAnImageFile()
        Dim s As WebSession = site.SignedIn()
        ' IsFile "1" selects the file row rather than the object row.
        Dim logo = Find(s, "Company logo").Single(Function(r) r("IsFile") = "1")
        Dim p As Page = s.GetPage("thumbnail.aspx?objtype=0&docid=" & logo("ObjIDs") & "&docver=-1&fileid=" & logo("FileIDs"))
        Assert.Equal("image/png", p.Headers("Content-Type"))
        ' The PNG signature has a non-ASCII byte 0 followed by the ASCII letters PNG at bytes 1 to
        ' 3.
        Assert.Equal("PNG", Encoding.ASCII.GetString(p.Bytes, 1, 3))
        ' In a PNG the IHDR width is a big-endian four-byte value at bytes 16 to 19, so byte 19 is
        ' its low byte; 128 there fits a 128-pixel-wide thumbnail.
        Assert.Equal(128, p.Bytes(19))
    End Sub

    <Fact>
    Public Sub ObjectTypeIcon()
        Dim p As Page = site.SignedIn().GetPage("objecttypeicon.aspx?objtype=101")
        ' The disposition names the file after the type id with a .PNG extension and carries no
        ' inline or attachment keyword.
        Assert.Equal({"image/png", "filename=101.PNG"}, {p.Headers("Content-Type"), p.Headers("Content-Disposition")})
        ' Bytes 19 and 23 are the low bytes of the IHDR width and height, so the icon is 16 by 16.
        Assert.Equal({16, 16}, {p.Bytes(19), p.Bytes(23)})
    End Sub

    <Fact>
    Public Sub RequiredAndInvalidValuesAreRefused()
        Dim s As WebSession = site.SignedIn()
        ' Class "10" requires the Customer lookup, which this first post leaves empty.
        Dim p As Page = ChooseClass(s, s.GetPage("editdocprops.aspx?objecttypeid=0"), "10")
        p = s.PostBack(p, Fields(Field(p, 0), Unique("Refused"), "button_ok", "OK"))
        ' Errors are written into the script variable g_szErr, with quotes escaped as \" inside
        ' the script string.
        Assert.Contains("var g_szErr = 'The field \""Customer\"" is required.';", p.Body)
        ' The title is not posted again; the error now concerns only Amount, so the form kept it.
        p = s.PostBack(p, Fields(Field(p, 1010), "1", Field(p, 1006), "many", "button_ok", "OK"))
        Assert.Contains("var g_szErr = 'The value of the field \""Amount\"" is not valid.';", p.Body)
        ' The form stays for correcting.
        Assert.Contains("var g_szErr = '';", s.PostBack(p, Fields(Field(p, 1006), "7.5", "button_ok", "OK")).Body)
        ' Whole numbers beyond the range of their type are refused too.
        p = ChooseClass(s, s.GetPage("editdocprops.aspx?objecttypeid=0"), "11")
        ' 3000000000 is above the largest signed 32-bit value, 2147483647.
        p = s.PostBack(p, Fields(Field(p, 0), Unique("Refused"), Field(p, 1004), "3000000000", "dd_named_acl", "1", "button_ok", "OK"))
        Assert.Contains("var g_szErr = 'The value of the field \""Page count\"" is not valid.';", p.Body)
        ' A valid page count clears the earlier error; the 20-digit number is above the largest
        ' signed 64-bit value, 9223372036854775807.
        p = s.PostBack(p, Fields(Field(p, 1004), "3", Field(p, 1005), "99999999999999999999", "button_ok", "OK"))
        Assert.Contains("var g_szErr = 'The value of the field \""Archive number\"" is not valid.';", p.Body)
    End Sub

    <Fact>
    Public Sub ChangingTheClassSwapsItsProperties()
        Dim s As WebSession = site.SignedIn()
        ' Class "0" shows Keywords among its properties.
        Dim p As Page = ChooseClass(s, s.GetPage("editdocprops.aspx?objecttypeid=0"), "0")
        Assert.Contains(">Keywords:<", p.Body)
        ' Posting the title without button_ok only stores it in the form.
        p = s.PostBack(p, Fields(Field(p, 0), "kept"))
        ' Changing the class swaps the class-specific properties.
        p = ChooseClass(s, p, "11")
        Assert.DoesNotContain(">Keywords:<", p.Body)
        Assert.Contains(">Meeting time:<", p.Body)
        ' The title survives the class change; its control name is read from the new page.
        Assert.Contains("value=""kept"" name=""" & Field(p, 0), p.Body)
    End Sub

    <Fact>
    Public Sub LookupFilteredByStringAndByOwner()
        Dim s As WebSession = site.SignedIn()
        Dim p As Page = ChooseClass(s, s.GetPage("editdocprops.aspx?objecttypeid=0"), "0")
        ' setfilterstring sends the property in taskparam and the pattern "M*" in taskparam3;
        ' afterwards only the empty option and "Minutes" remain.
        p = s.PostBack(p, Fields("task", "setfilterstring", "taskparam", "1014", "taskparam2", "-1", "taskparam3", "M*"))
        Assert.Equal({"", "Minutes"}, Options(p, 1014))
        Assert.Contains("MFSetFilterString(1014,-1, &#39;M\u002a&#39;)", p.Body)
        ' Cities follow the chosen country.
        p = s.GetPage("editdocprops.aspx?objecttypeid=101")
        ' With no country chosen, the city list holds only the empty option.
        Assert.Equal({""}, Options(p, 1013))
        ' Choosing country "2" posts back and fills the city list.
        p = s.PostBack(p, Fields(Field(p, 1012), "2", "__EVENTTARGET", Field(p, 1012)))
        Assert.Equal({"", "Leeds", "London"}, Options(p, 1013))
        ' Also when the owner is a multi-select lookup whose first slot is empty.
        p = ChooseClass(s, s.GetPage("editdocprops.aspx?objecttypeid=0"), "0")
        p = s.PostBack(p, Fields("task", "addproperty", "taskparam", "1023"))
        p = s.PostBack(p, Fields("task", "addproperty", "taskparam", "1024"))
        ' morefields adds slot "_1" to property 1023; the next post fills that slot while "_0"
        ' stays empty, and the dependent list still filters by it.
        p = s.PostBack(p, Fields("task", "morefields", "taskparam", "1023"))
        p = s.PostBack(p, Fields(Field(p, 1023, "_1"), "3", "__EVENTTARGET", Field(p, 1023, "_1")))
        Assert.Equal({"", "Berlin"}, Options(p, 1024, "_0"))
    End Sub

    <Fact>
    Public Sub ValueAddedToValueList()
        Dim s As WebSession = site.SignedIn()
        Dim name As String = Unique("Type")
        Dim p As Page = ChooseClass(s, s.GetPage("editdocprops.aspx?objecttypeid=0"), "0")
        ' The editor offers adding a value to value list 112.
        Assert.Contains("MFAddValueToValueList(112)", p.Body)
        p = s.PostBack(p, Fields("task", "addvaluetovaluelist", "taskparam", "112", "taskparam2", name))
        ' The new value appears among property 1014's options, so that property draws on list 112.
        Assert.Contains(name, Options(p, 1014))
    End Sub

    <Fact>
    Public Sub MorePropertiesAddedAndRemoved()
        Dim s As WebSession = site.SignedIn()
        Dim p As Page = ChooseClass(s, s.GetPage("editdocprops.aspx?objecttypeid=0"), "11")
        ' The propsid comes from the script variable g_iPropsID; the list offers Keywords but not
        ' Meeting time, which class "11" already shows.
        Dim more As String = s.GetPage("moreproperties.aspx?propsid=" & Regex.Match(p.Body, "var g_iPropsID = (\d+);").Groups(1).Value).Body
        Assert.Contains("<option value=""1002"">Keywords</option>", more)
        Assert.DoesNotContain(">Meeting time<", more)
        p = s.PostBack(p, Fields("task", "addproperty", "taskparam", "1002"))
        ' A property added by hand gets a remove link.
        Assert.Contains("javascript:MFRemoveProperty(1002);", p.Body)
        p = s.PostBack(p, Fields("task", "addproperty", "taskparam", "1011"))
        p = s.PostBack(p, Fields("task", "morefields", "taskparam", "1011"))
        ' Field returns "" when no control matches, so NotEmpty and Empty test whether slot "_1"
        ' exists.
        Assert.NotEmpty(Field(p, 1011, "_1"))
        ' removefield with taskparam2 "1" removes slot "_1" of 1011.
        p = s.PostBack(p, Fields("task", "removefield", "taskparam", "1011", "taskparam2", "1"))
        Assert.Empty(Field(p, 1011, "_1"))
        p = s.PostBack(p, Fields("task", "removeproperty", "taskparam", "1002"))
        Assert.Empty(Field(p, 1002))
        ' An automatic yes/no property added by hand has no value yet.
        Assert.Contains("javascript:MFRemoveProperty(1022);", s.PostBack(p, Fields("task", "addproperty", "taskparam", "1022")).Body)
    End Sub

    <Fact>
    Public Sub PermissionsChoiceApplied()
        Dim s As WebSession = site.SignedIn()
        Dim title As String = Unique("Acl")
        Dim p As Page = s.GetPage("editdocprops.aspx?objecttypeid=101")
        ' Without a choice the object is refused.
        p = s.PostBack(p, Fields(Field(p, 0), title, "button_ok", "OK"))
        Assert.Contains("The field \""Permissions\"" is required.", p.Body)
        ' The permissions list posts back as __EVENTTARGET, and the page then shows choice "2"
        ' selected.
        p = s.PostBack(p, Fields(Field(p, 0), title, "dd_named_acl", "2", "__EVENTTARGET", "dd_named_acl"))
        Assert.Contains("<option selected=""selected"" value=""2"">", p.Body)
        ' The response is not read; the edit page below checks what was saved.
        s.PostBack(p, Fields("button_ok", "OK"))
        p = s.GetPage("editdocprops.aspx?objver=" & Find(s, title).Single()("ObjVers"))
        ' The saved choice comes back selected, with its name, in the object's editor.
        Assert.Contains("<option selected=""selected"" value=""2"">Only Alice may edit</option>", p.Body)
    End Sub

    <Fact>
    Public Sub OldVersionOpensReadOnly()
        Dim s As WebSession = site.SignedIn()
        Dim latest = Find(s, "Sales contract Acme").First(Function(r) r("ObjTypes") = "0")
        Dim history As String = s.GetPage("doclisting.aspx?listing=history&objver=" & latest("ObjVers")).Body
        ' The history listing writes each version as arrObjVers[n]="..."; the first value other
        ' than the latest is an older version.
        Dim old As String = Regex.Matches(history, "arrObjVers\[\d+\]=""(\d+)"";").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).First(Function(v) v <> latest("ObjVers"))
        Dim body As String = s.GetPage("editdocprops.aspx?objver=" & old).Body
        ' The More properties button is rendered disabled.
        Assert.Contains("onclick=""MFShowMoreProperties()"" disabled>", body)
        Assert.Contains("<input type=""text"" value=""Sales contract Acme"" readonly=""ReadOnly""", body)
        Assert.Contains("id=""prop_100"" class=""aspNetDisabled", body)
        ' The negative lookahead fails the check if any text input for a property lacks readonly.
        Assert.DoesNotMatch("<input type=""text""(?![^>]*readonly)[^>]*_prop_", body)
    End Sub

    ' ---- helpers ----

    Private Shared Function Unique(prefix As String) As String
        ' Ten of the 32 hex digits of a new GUID, for example "Single 3f2a9c01be", so each call's
        ' title differs from every earlier object on the shared site.
        Return prefix & " " & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>The rows a quick search lists: the arr* values of the listing, by row.</summary>
    Private Shared Function Find(s As WebSession, text As String) As List(Of Dictionary(Of String, String))
        ' The text is searched in metadata only, and the listing's arr* values are split into one
        ' dictionary per row.
        Return ListingRows(s.Post("doclisting.aspx", Fields("quicksearch", text, "searchin", "metadata")).Body)
    End Function

    Private Shared Function Open(s As WebSession, row As Dictionary(Of String, String)) As Page
        ' Only ObjVers and FileIDs are sent, so the row must be one that carries a file id.
        Return s.GetPage("openfile.aspx?objver=" & row("ObjVers") & "&fileid=" & row("FileIDs"))
    End Function

    ''' <summary>The name of the editor's control for a property (numbered anew on every request).</summary>
    Private Shared Function Field(p As Page, pd As Integer, Optional slot As String = "") As String
        ' Names have the form "<number>_prop_<id><slot>", and the number changes with every
        ' response, so names must be read from the page just returned; the closing quote in the
        ' pattern stops id 10 from matching 1010. No match gives "".
        Return Regex.Match(p.Body, "name=""(\d+_prop_" & pd & slot & ")""").Groups(1).Value
    End Function

    Private Shared Function Options(p As Page, pd As Integer, Optional slot As String = "") As String()
        ' Singleline lets .*? cross lines, and the lazy match stops at the first </select> after
        ' the control's name, so only that list's options are taken, including its empty first
        ' option.
        Dim list As String = Regex.Match(p.Body, "name=""\d+_prop_" & pd & slot & """.*?</select>", RegexOptions.Singleline).Value
        Return Regex.Matches(list, "<option[^>]*>([^<]*)<").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Private Shared Function ChooseClass(s As WebSession, p As Page, classId As String) As Page
        ' The class list's name has no number prefix, unlike Field names; posting it as
        ' __EVENTTARGET imitates its automatic postback.
        Return s.PostBack(p, Fields("prop_100", classId, "__EVENTTARGET", "prop_100"))
    End Function

    ''' <summary>NewDocument.aspx with these uploads (name, content, ...), then OK: the editor of the new document.</summary>
    Private Shared Function NewDocument(s As WebSession, ParamArray files() As String) As Page
        Dim p As Page = s.GetPage("NewDocument.aspx?objecttypeid=0")
        ' The arguments are read as name, content pairs, two at a time.
        For i = 0 To files.Length - 1 Step 2
            p = Upload(s, p, files(i), files(i + 1))
        Next
        ' OK on the upload control leads on to the property editor of the new document.
        Return s.PostBack(p, Fields("m_FileUpload$m_btnOK", "OK"))
    End Function

    ''' <summary>A new Document with the files a.txt and b.txt, left checked out; returns its title.</summary>
    Private Shared Function CreateCheckedOut(s As WebSession, prefix As String) As String
        Dim title As String = Unique(prefix)
        Dim p As Page = ChooseClass(s, NewDocument(s, "a.txt", "aaa", "b.txt", "bbb"), "0")
        ' Field is read from the page the class change returned; the check-in box is posted as
        ' Nothing so that the document stays checked out, which the check-in and file-page tests
        ' need.
        s.PostBack(p, Fields(Field(p, 0), title, "dd_named_acl", "1", "m_cboxCheckinImmediately", Nothing, "button_ok", "OK"))
        Return title
    End Function

    ''' <summary>Uploads a file with the upload control: its "Add files" mode (entered here unless a
    ''' Replace already shows the upload box), then "Upload file", which posts to its PostBackUrl.</summary>
    Private Shared Function Upload(s As WebSession, p As Page, name As String, content As String) As Page
        ' After Replace the box m_FileUpload_upload_0 is already shown; otherwise "Add files" has
        ' to be posted first.
        If Not p.Body.Contains("m_FileUpload_upload_0") Then p = s.PostBack(p, Fields("m_FileUpload$m_btnAddFile", "Add files"))
        ' The PostBackUrl is read from the WebForm_DoPostback call in the OK button, whose quotes
        ' appear as &quot;; the lazy group stops at the first closing &quot;.
        Dim url As String = Regex.Match(p.Body, "WebForm_DoPostback\(&quot;m_FileUpload\$m_btnOK&quot;,&quot;&quot;,&quot;([^""]*?)&quot;").Groups(1).Value
        ' The file goes in field m_FileUpload$upload_0 as UTF-8 bytes, posted to the rewritten
        ' form action.
        Return s.PostBack(WithAction(p, url), Fields("m_FileUpload$m_btnOK", "Upload file"),
                          New Dictionary(Of String, (FileName As String, Content As Byte())) From {{"m_FileUpload$upload_0", (name, Encoding.UTF8.GetBytes(content))}})
    End Function

    ''' <summary>Clicks the index-th Replace/Remove link of the upload control (a LinkButton with a PostBackUrl).</summary>
    Private Shared Function Command(s As WebSession, p As Page, label As String, index As Integer) As Page
        ' Each link whose text is the label yields its control id (group 1) and its PostBackUrl
        ' (group 2); index picks the nth one, and the collection's indexer throws if there are
        ' fewer matches.
        Dim m As Match = Regex.Matches(p.Body, "WebForm_DoPostback\(&quot;([^&]*)&quot;,&quot;&quot;,&quot;([^""]*?)&quot;[^>]*>" & label & "<")(index)
        ' Posting the control id as __EVENTTARGET to the link's URL stands for the click.
        Return s.PostBack(WithAction(p, m.Groups(2).Value), Fields("__EVENTTARGET", m.Groups(1).Value))
    End Function

    ''' <summary>The page as the browser's script leaves it when a control posts to its PostBackUrl.</summary>
    Private Shared Function WithAction(p As Page, action As String) As Page
        ' Only the first form's action is replaced; group 1 keeps everything up to the opening
        ' quote, and the old URL is dropped.
        Dim body As String = New Regex("(<form\b[^>]*\baction="")[^""]*").Replace(p.Body, Function(m) m.Groups(1).Value & action, 1)
        ' Url, Status and Headers are carried over, and the rewritten body is stored as UTF-8
        ' bytes.
        Return New Page With {.Url = p.Url, .Status = p.Status, .Headers = p.Headers, .Bytes = Encoding.UTF8.GetBytes(body)}
    End Function
End Class
