' Stand-in for the document server's COM API (namespace MFilesAPI): one vault's structure and
' objects, read from the data file, and the session logic (searches, versions, files) working on it.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace MFilesAPI

    Friend Class VaultData
        Public Srv As Server
        Public GUID, Name As String, Express As Boolean, UserIDs As List(Of Integer)
        Public Types As New List(Of ObjType)
        Public PDs As New List(Of PropertyDef)
        Public Classes As New List(Of ObjectClass)
        Public Groups As New List(Of ClassGroup)
        Public Workflows As New List(Of ValueListItem)
        Public States As New Dictionary(Of Integer, List(Of StateRec))
        Public ViewDefs As New List(Of View)
        Public ACLs As New List(Of NamedACL)
        Public Folders As New List(Of FolderRec)
        Public Objects As New List(Of ObjRec)
        Public NextFileID As Integer = 1, NextTransfer As Integer = 1
        Public Transfers As New Dictionary(Of Integer, MemoryStream)

        Public Sub New(srv As Server, vx As XElement, sx As XElement)
            Me.Srv = srv
            GUID = vx.@guid : Name = vx.@name : Express = vx.@express = "true"
            UserIDs = If(vx.@users Is Nothing, srv.Users.Select(Function(u) u.ID).ToList(), IdList(vx.@users))
            For Each a In sx.Elements("acl")
                ACLs.Add(New NamedACL With {.ID = CInt(a.@id), .Name = a.@name, .AccessControlList = Acl(a.@editors, CInt(a.@id))})
            Next
            For Each l In sx.Elements("list")
                Dim t As New ObjType With {.ID = CInt(l.@id), .NameSingular = l.@name, .NamePlural = If(l.@plural, l.@name),
                    .RealObjectType = l.@real = "true", .CanHaveFiles = l.@files = "true", .AllowAdding = l.@adding <> "false",
                    .HasOwnerType = l.@owner IsNot Nothing, .OwnerType = CInt(If(l.@owner, "-1")), .OwnerPropertyDef = CInt(If(l.@ownerpd, "-1")),
                    .AccessControlList = Acl(l.@editors, 0), .IconColor = l.@icon, .Builtin = l.@builtin}
                For Each i In l.Elements("item")
                    t.Items.Add(New ValueListItem With {.ID = CInt(i.@id), .Name = i.@name, .ValueListID = t.ID,
                        .HasOwner = i.@owner IsNot Nothing, .OwnerID = CInt(If(i.@owner, "0")), .Deleted = i.@deleted = "true"})
                Next
                Types.Add(t)
            Next
            For Each p In sx.Elements("pd")
                Dim d As New PropertyDef With {.ID = CInt(p.@id), .Name = p.@name, .DataType = CType(CInt(p.@type), MFDataType),
                    .BasedOnValueList = p.@list IsNot Nothing, .ValueList = CInt(If(p.@list, "-1")),
                    .UpdateType = If(p.@auto = "true", MFUpdateType.MFUpdateTypeServerAuto, MFUpdateType.MFUpdateTypeNormal),
                    .AccessControlList = Acl(p.@editors, 0), .AutomaticValueType = CType(CInt(If(p.@autovalue, "0")), MFAutomaticValueType),
                    .ContentType = CType(CInt(If(p.@content, "0")), MFContentType)}
                d.OwnerPropertyDef = New OwnerPropertyDef With {.ID = CInt(If(p.@ownerpd, "-1")), .IsRelationFiltering = p.@ownerpd IsNot Nothing}
                PDs.Add(d)
            Next
            For Each c In sx.Elements("class")
                Dim oc As New ObjectClass With {.ID = CInt(c.@id), .Name = c.@name, .ObjectType = CInt(c.@type), .Workflow = CInt(If(c.@workflow, "0"))}
                If c.@acl IsNot Nothing Then oc.ACLForObjects = NamedAcl(CInt(c.@acl))
                For Each s In c.@props.Split(","c)
                    oc.AssociatedPropertyDefs.Add(-1, New AssociatedPropertyDef With {.PropertyDef = CInt(s.TrimEnd("!"c)), .Required = s.EndsWith("!")})
                Next
                Classes.Add(oc)
            Next
            For Each g In sx.Elements("group")
                Groups.Add(New ClassGroup With {.Name = g.@name, .ObjectType = CInt(g.@type), .Members = New IDs With {.L = IdList(g.@members)}})
            Next
            For Each w In sx.Elements("workflow")
                Workflows.Add(New ValueListItem With {.ID = CInt(w.@id), .Name = w.@name, .ValueListID = 7})
                States(CInt(w.@id)) = w.Elements("state").Select(Function(s) New StateRec With {.ID = CInt(s.@id), .Name = s.@name, .NextStates = IdList(s.@next)}).ToList()
            Next
            For Each v In sx.Elements("view")
                LoadView(v, 0)
            Next
            For Each f In vx.Descendants("folder")
                Folders.Add(New FolderRec With {.ID = CInt(f.@id), .Name = f.@name, .Parent = If(f.Parent.Name = "folder", CInt(f.Parent.@id), -1)})
            Next
            For Each o In vx.Elements("object")
                LoadObject(o)
            Next
        End Sub

        Private Sub LoadView(x As XElement, parent As Integer)
            Dim v As New View With {.ID = CInt(x.@id), .Name = x.@name, .Visible = x.@visible <> "false", .Owner = CInt(If(x.@owner, "0")),
                .ViewType = If(x.@type = "folder", MFViewType.MFViewTypeFolder, MFViewType.MFViewTypeListing), .HasParent = parent <> 0, .Parent = parent}
            v.Common = v.Owner = 0
            For Each c In x.Elements("cond")
                v.SearchConditions.Add(-1, ParseCond(c))
            Next
            For Each l In x.Elements("level")
                v.Levels.Add(-1, New ExpressionEx With {.Expression = ParseExpr(l.@on, l.@flags), .FilterLevel = CInt(If(l.@filterlevel, "0"))})
            Next
            ViewDefs.Add(v)
            For Each c In x.Elements("view")
                LoadView(c, v.ID)
            Next
        End Sub

        Private Sub LoadObject(x As XElement)
            Dim o As New ObjRec With {.Type = CInt(x.@type), .ID = CInt(x.@id), .ACL = CopyAcl(NamedAcl(CInt(If(x.@acl, "1")))), .Folders = IdList(x.@folders)}
            For Each vx In x.Elements("version")
                Dim at = Date.Parse(vx.@at, Globalization.CultureInfo.InvariantCulture), by = CInt(vx.@by)
                Dim v As VerRec
                If o.Versions.Count = 0 Then
                    v = New VerRec With {.Version = 1}
                    o.Versions.Add(v)
                    v.SetProp(100, FromText(MFDataType.MFDatatypeLookup, x.@class))
                    v.SetProp(20, FromText(MFDataType.MFDatatypeTimestamp, vx.@at))
                    v.SetProp(25, FromText(MFDataType.MFDatatypeLookup, vx.@by))
                Else
                    v = NewVersion(o)
                End If
                For Each p In vx.Elements("p")
                    v.SetProp(CInt(p.@id), FromText(PD(CInt(p.@id)).DataType, p.Value))
                Next
                If vx.@comment IsNot Nothing Then v.SetProp(33, FromText(MFDataType.MFDatatypeMultiLineText, vx.@comment))
                For Each fx In vx.Elements("file")
                    Dim id = CInt(fx.@id)
                    Dim f = v.Files.FirstOrDefault(Function(y) y.ID = id)
                    If f Is Nothing Then
                        f = New FileRec With {.ID = id, .Version = 1}
                        v.Files.Add(f)
                    End If
                    f.Title = fx.@title : f.Ext = fx.@ext : f.Changed = at.ToUniversalTime()
                    f.Data = If(fx.@base64 = "true", Convert.FromBase64String(fx.Value.Trim()), Text.Encoding.UTF8.GetBytes(fx.Value))
                    NextFileID = Math.Max(NextFileID, id + 1)
                Next
                v.SetProp(22, FromText(MFDataType.MFDatatypeBoolean, If(x.@sfd, (v.Files.Count = 1).ToString())))
                Touch(v, by, at)
            Next
            o.CheckedOutTo = CInt(If(x.@checkedout, "0"))
            ' Objects that are checked out when loaded always report this fixed host name, whereas
            ' the real server reports the computer the checkout was made from.
            If o.CheckedOutTo <> 0 Then o.Host = "WORKSTATION"
            Objects.Add(o)
        End Sub

        ' ---------------------------------------------------------------- lookups of the structure

        Public Function PD(id As Integer) As PropertyDef
            Return PDs.FirstOrDefault(Function(p) p.ID = id)
        End Function

        Public Function Type(id As Integer) As ObjType
            Dim t = Types.FirstOrDefault(Function(x) x.ID = id)
            If t Is Nothing Then Throw Fail("Unknown object type or value list " & id & ".")
            Return t
        End Function

        Public Function NamedAcl(id As Integer) As AccessControlList
            Return ACLs.First(Function(a) a.ID = id).AccessControlList
        End Function

        Public Shared Function CopyAcl(a As AccessControlList) As AccessControlList
            Return New AccessControlList With {.Editors = If(a.Editors Is Nothing, Nothing, a.Editors.ToList()), .NamedACLID = a.NamedACLID}
        End Function

        Public Function NewVersion(o As ObjRec) As VerRec
            Dim p = o.Last
            Dim v As New VerRec With {.Version = p.Version + 1, .Files = p.Files.Select(Function(f) f.Copy()).ToList(),
                .Props = p.Props.Where(Function(x) x.PropertyDef <> 33).Select(Function(x) x.Clone()).ToList()}
            o.Versions.Add(v)
            Return v
        End Function

        Public Shared Sub Touch(v As VerRec, user As Integer, at As Date)
            Dim ts As New TypedValue, u As New TypedValue
            ts.SetValue(MFDataType.MFDatatypeTimestamp, at)
            u.SetValue(MFDataType.MFDatatypeLookup, user)
            v.SetProp(21, ts) : v.SetProp(24, ts) : v.SetProp(23, u)
        End Sub
    End Class

    ''' <summary>What one logged-in user does in one vault.</summary>
    Friend Class Sess
        Public D As VaultData, U As UserRec, Host As String

        Public Function Users() As IEnumerable(Of UserRec)
            Return D.Srv.Users.Where(Function(x) D.UserIDs.Contains(x.ID))
        End Function

        Public Function Obj(type As Integer, id As Integer) As ObjRec
            Dim o = D.Objects.FirstOrDefault(Function(x) x.Type = type AndAlso x.ID = id)
            If o Is Nothing Then Throw Fail("Object " & type & "-" & id & " not found.")
            Return o
        End Function

        ''' <summary>The version a user sees as the latest: not another user's checked-out one.</summary>
        Public Function RepVer(o As ObjRec) As VerRec
            If o.CheckedOutTo <> 0 AndAlso o.CheckedOutTo <> U.ID AndAlso o.Versions.Count > 1 Then Return o.Versions(o.Versions.Count - 2)
            Return o.Last
        End Function

        Public Function LatestCheckedIn(o As ObjRec) As Integer
            Return If(o.CheckedOutTo <> 0, o.Last.Version - 1, o.Last.Version)
        End Function

        Public Function Ver(ov As ObjVer, latest As Boolean) As VerRec
            Dim o = Obj(ov.Type, ov.ID)
            If latest OrElse ov.Version = -1 Then Return RepVer(o)
            Dim v = o.Versions.FirstOrDefault(Function(x) x.Version = ov.Version)
            If v Is Nothing Then Throw Fail("Version " & ov.Version & " of object " & ov.ID & " not found.")
            Return v
        End Function

        Public Function Title(v As VerRec) As String
            Dim t = v.Prop(0)
            Return If(t Is Nothing, "", t.DisplayValue)
        End Function

        ''' <summary>Items of a value list; for a real object type, its objects.</summary>
        Public Function Items(list As Integer) As List(Of ValueListItem)
            Dim t = D.Type(list)
            Select Case t.Builtin
                Case "classes" : Return D.Classes.Select(Function(c) New ValueListItem With {.ID = c.ID, .Name = c.Name, .ValueListID = list, .OwnerID = c.ObjectType}).ToList()
                Case "users" : Return Users().Select(Function(x) New ValueListItem With {.ID = x.ID, .Name = x.Name, .ValueListID = list}).ToList()
                Case "workflows" : Return D.Workflows.ToList()
                Case "states" : Return D.States.SelectMany(Function(kv) kv.Value.Select(Function(s) New ValueListItem With {.ID = s.ID, .Name = s.Name, .ValueListID = list, .OwnerID = kv.Key, .HasOwner = True})).ToList()
            End Select
            If Not t.RealObjectType Then Return t.Items
            Dim ownerPd = If(t.HasOwnerType, D.Type(t.OwnerType).OwnerPropertyDef, -1)
            Return D.Objects.Where(Function(o) o.Type = list).Select(Function(o)
                                                                        Dim v = RepVer(o), ow = v.Prop(ownerPd)
                                                                        Return New ValueListItem With {.ID = o.ID, .Name = Title(v), .ValueListID = list, .Deleted = o.Deleted, .Obj = o,
                                                                            .HasOwner = ow IsNot Nothing, .OwnerID = If(ow Is Nothing OrElse ow.IsNULL, 0, ow.LookupIDs(0))}
                                                                    End Function).ToList()
        End Function

        ''' <summary>A copy of the value with the names and deleted flags of its lookup items filled in.</summary>
        Public Function Resolve(tv As TypedValue, list As Integer) As TypedValue
            Dim c = tv.Clone()
            If c.IsLookup AndAlso Not c.IsNULL AndAlso D.Types.Any(Function(t) t.ID = list) Then
                Dim its = Items(list)
                c.SetRows(c.LookupIDs.Select(Function(id)
                                                 Dim it = its.FirstOrDefault(Function(x) x.ID = id)
                                                 Return New Object() {id, If(it Is Nothing, "", it.Name), -1, it IsNot Nothing AndAlso it.Deleted}
                                             End Function).ToList())
            End If
            Return c
        End Function

        Public Function ResolveProp(p As PropertyValue) As PropertyValue
            Dim pdef = D.PD(p.PropertyDef)
            Return New PropertyValue With {.PropertyDef = p.PropertyDef, .TypedValue = If(pdef Is Nothing, p.TypedValue.Clone(), Resolve(p.TypedValue, pdef.ValueList))}
        End Function

        Public Function Props(v As VerRec) As PropertyValues
            Return New PropertyValues With {.L = v.Props.Select(AddressOf ResolveProp).ToList()}
        End Function

        ' ---------------------------------------------------------------- object versions

        Public Function OV(o As ObjRec, v As VerRec) As ObjectVersion
            Dim r As New ObjectVersion With {.Title = Title(v), .DisplayID = CStr(o.ID), .CheckedOutTo = o.CheckedOutTo,
                .LatestCheckedInVersion = LatestCheckedIn(o), .ObjectCheckedOut = o.CheckedOutTo <> 0,
                .ObjectCheckedOutToThisUser = o.CheckedOutTo = U.ID, .ThisVersionCheckedOut = o.CheckedOutTo <> 0 AndAlso v Is o.Last,
                .ThisVersionLatestToThisUser = v Is RepVer(o), .HasRelationshipsFromThis = RefsFrom(v).Any(), .HasRelationshipsToThis = RefsTo(o).Any()}
            r.ObjVer.SetIDs(o.Type, o.ID, v.Version)
            Dim sfd = v.Prop(22)
            r.SingleFile = sfd IsNot Nothing AndAlso Not sfd.IsNULL AndAlso CBool(sfd.Value) AndAlso v.Files.Count > 0
            r.Files.L = v.Files.Select(Function(f) f.Info()).ToList()
            If o.CheckedOutTo <> 0 Then
                r.CheckedOutVersion = o.Last.Version
                r.CheckedOutToUserName = D.Srv.Users.First(Function(x) x.ID = o.CheckedOutTo).Name
                r.CheckedOutToHostName = o.Host
            End If
            r.LatestCheckedInVersionOrCheckedOutVersion = v.Version = r.LatestCheckedInVersion OrElse r.ThisVersionCheckedOut
            Return r
        End Function

        Public Function OVs(objs As IEnumerable(Of ObjRec)) As ObjectVersions
            Return New ObjectVersions With {.L = objs.Select(Function(o) OV(o, RepVer(o))).ToList()}
        End Function

        Public Function OVAP(o As ObjRec) As ObjectVersionAndProperties
            Return New ObjectVersionAndProperties With {.VersionData = OV(o, o.Last), .Properties = Props(o.Last)}
        End Function

        Private Function IsRealList(list As Integer) As Boolean
            Return D.Types.Any(Function(t) t.ID = list AndAlso t.RealObjectType)
        End Function

        ''' <summary>Objects that the lookups of this version refer to.</summary>
        Public Function RefsFrom(v As VerRec) As List(Of ObjRec)
            Dim r As New List(Of ObjRec)
            For Each p In v.Props
                Dim pdef = D.PD(p.PropertyDef)
                If pdef IsNot Nothing AndAlso pdef.BasedOnValueList AndAlso IsRealList(pdef.ValueList) Then
                    r.AddRange(D.Objects.Where(Function(o) o.Type = pdef.ValueList AndAlso Not o.Deleted AndAlso p.TypedValue.LookupIDs.Contains(o.ID)))
                End If
            Next
            Return r.Distinct().ToList()
        End Function

        Public Function RefsTo(target As ObjRec) As List(Of ObjRec)
            Return D.Objects.Where(Function(o) o IsNot target AndAlso Not o.Deleted AndAlso RefsFrom(RepVer(o)).Contains(target)).ToList()
        End Function

        ' ---------------------------------------------------------------- searches

        ''' <summary>The value an expression takes on an object version (lookups with names).</summary>
        Public Function Value(o As ObjRec, v As VerRec, e As Expression) As TypedValue
            Dim tv As New TypedValue
            Select Case e.Kind
                Case MFExpressionType.MFExpressionTypePropertyValue
                    Dim p = v.Props.FirstOrDefault(Function(x) x.PropertyDef = e.PropertyDef)
                    Return If(p Is Nothing, Nothing, ResolveProp(p).TypedValue)
                Case MFExpressionType.MFExpressionTypeTypedValue
                    Dim ids = v.Props.Where(Function(p) p.TypedValue.IsLookup AndAlso D.PD(p.PropertyDef) IsNot Nothing AndAlso D.PD(p.PropertyDef).ValueList = e.ValueList).SelectMany(Function(p) p.TypedValue.LookupIDs).Distinct()
                    tv.SetValue(MFDataType.MFDatatypeMultiSelectLookup, ids.Cast(Of Object).ToArray())
                    Return Resolve(tv, e.ValueList)
                Case MFExpressionType.MFExpressionTypeStatusValue
                    Select Case e.StatusType
                        Case MFStatusType.MFStatusTypeObjectTypeID : tv.SetValue(MFDataType.MFDatatypeLookup, New Object() {o.Type, D.Type(o.Type).NamePlural, -1, False})
                        Case MFStatusType.MFStatusTypeObjectID : tv.SetValue(MFDataType.MFDatatypeInteger, o.ID)
                        Case MFStatusType.MFStatusTypeObjectVersionID : tv.SetValue(MFDataType.MFDatatypeInteger, v.Version)
                        Case MFStatusType.MFStatusTypeDeleted : tv.SetValue(MFDataType.MFDatatypeBoolean, o.Deleted)
                        Case MFStatusType.MFStatusTypeIsLatestCheckedInVersion : tv.SetValue(MFDataType.MFDatatypeBoolean, v.Version = LatestCheckedIn(o))
                        Case MFStatusType.MFStatusTypeCheckedOut : tv.SetValue(MFDataType.MFDatatypeBoolean, o.CheckedOutTo <> 0)
                        Case MFStatusType.MFStatusTypeCheckedOutTo : tv.SetValue(MFDataType.MFDatatypeLookup, If(o.CheckedOutTo = 0, Nothing, CObj(o.CheckedOutTo)))
                        Case Else : Return Nothing
                    End Select
                    Return tv
            End Select
            Return Nothing
        End Function

        Private Shared Function Ids(tv As TypedValue) As List(Of Integer)
            Return If(tv.IsLookup, tv.LookupIDs, New List(Of Integer) From {CInt(tv.Value)})
        End Function

        ''' <summary>Compares a value with a condition's value: Equal, Contains or a DOS wildcard pattern.</summary>
        Public Shared Function Test(actual As TypedValue, ct As MFConditionType, want As TypedValue) As Boolean
            If ct = MFConditionType.MFConditionTypeEqual Then
                If want.IsNULL Then Return actual Is Nothing OrElse actual.IsNULL
                If actual Is Nothing OrElse actual.IsNULL Then Return False
                If actual.IsLookup OrElse want.IsLookup Then Return Ids(actual).Intersect(Ids(want)).Any()
                Return actual.CompareTo(want) = 0
            End If
            Dim a = If(actual Is Nothing, "", actual.DisplayValue)
            If ct = MFConditionType.MFConditionTypeContains Then Return a.IndexOf(want.DisplayValue, StringComparison.OrdinalIgnoreCase) >= 0
            Dim rx = "^" & Regex.Escape(want.DisplayValue).Replace("\*", ".*").Replace("\?", ".") & "$"
            Return Regex.IsMatch(a, rx, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function

        ''' <summary>Full-text match of the words (all of them, or the phrase) in metadata and/or file contents.</summary>
        Public Function FullText(v As VerRec, words As String, flags As MFFullTextSearchFlags) As Boolean
            words = If(words, "").Trim()
            If words = "" OrElse words = "*" Then Return True
            Dim meta = (flags And MFFullTextSearchFlags.MFFullTextSearchFlagsLookInMetaData) <> 0
            Dim files = (flags And MFFullTextSearchFlags.MFFullTextSearchFlagsLookInFileData) <> 0
            If Not meta AndAlso Not files Then meta = True : files = True
            Dim sb As New Text.StringBuilder
            If meta Then
                For Each p In v.Props
                    sb.Append(ResolveProp(p).TypedValue.DisplayValue).Append(" "c)
                Next
            End If
            If files Then
                For Each f In v.Files
                    sb.Append(f.Title).Append(" "c)
                    If Not IsImage(f.Ext) Then sb.Append(Text.Encoding.UTF8.GetString(f.Data)).Append(" "c)
                Next
            End If
            Dim all = sb.ToString()
            Dim parts = If((flags And MFFullTextSearchFlags.MFFullTextSearchFlagsTypeAllWords) <> 0, words.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries), {words})
            Return parts.All(Function(w) all.IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0)
        End Function

        Public Function Match(o As ObjRec, v As VerRec, c As SearchCondition) As Boolean
            If c.Expression.Kind = MFExpressionType.MFExpressionTypeAnyField Then Return FullText(v, c.TypedValue.DisplayValue, c.Expression.FullTextFlags)
            If c.Expression.Kind = MFExpressionType.MFExpressionTypeStatusValue AndAlso c.Expression.StatusType = MFStatusType.MFStatusTypeLatestOrSpecific Then Return True
            Return Test(Value(o, v, c.Expression), c.ConditionType, c.TypedValue)
        End Function

        ''' <summary>Objects (their latest version for this user) matching all conditions.</summary>
        Public Function Search(conds As IEnumerable(Of SearchCondition)) As List(Of ObjRec)
            Dim deleted = conds.Any(Function(c) c.Expression.Kind = MFExpressionType.MFExpressionTypeStatusValue AndAlso c.Expression.StatusType = MFStatusType.MFStatusTypeDeleted)
            Return D.Objects.Where(Function(o) (deleted OrElse Not o.Deleted) AndAlso conds.All(Function(c) Match(o, RepVer(o), c))).ToList()
        End Function

        Public Function Results(objs As List(Of ObjRec), sort As Boolean) As ObjectSearchResults
            Dim q As IEnumerable(Of ObjRec) = objs
            If sort Then q = objs.OrderBy(Function(o) Title(RepVer(o)), StringComparer.CurrentCultureIgnoreCase)
            Return New ObjectSearchResults With {.MoreResults = objs.Count > D.Srv.MaxResults, .ObjectVersions = OVs(q.Take(D.Srv.MaxResults))}
        End Function

        ''' <summary>Parses an exported search: XML conditions, or else plain words for a full-text search.</summary>
        Public Function Exported(s As String) As List(Of SearchCondition)
            If s.TrimStart().StartsWith("<") Then Return XElement.Parse(s).Elements("cond").Select(AddressOf ParseCond).ToList()
            Dim c As New SearchCondition With {.ConditionType = MFConditionType.MFConditionTypeContains}
            c.Expression.SetAnyFieldExpression(MFFullTextSearchFlags.MFFullTextSearchFlagsTypeAllWords)
            c.TypedValue.SetValue(MFDataType.MFDatatypeText, s)
            Return New List(Of SearchCondition) From {c}
        End Function

        Public Function FolderNames(ex As ExpressionEx, conds As SearchConditions) As FolderNameListing
            Dim r As New FolderNameListing, seen As New HashSet(Of String)
            For Each o In Search(conds.Concat(ex.Conditions).ToList())
                Dim tv = Value(o, RepVer(o), ex.Expression)
                If tv Is Nothing OrElse tv.IsNULL Then Continue For
                If tv.IsLookup Then
                    Dim a = CType(tv.Value, Object(,))
                    For i = 0 To a.GetUpperBound(0)
                        Dim one As New TypedValue
                        one.SetValue(MFDataType.MFDatatypeLookup, New Object() {a(i, 0), a(i, 1), a(i, 2), a(i, 3)})
                        If seen.Add("L" & CStr(a(i, 0))) Then r.L.Add(one)
                    Next
                ElseIf seen.Add(tv.DisplayValue) Then
                    r.L.Add(tv)
                End If
            Next
            Return r
        End Function

        Public Function ItemMatch(it As ValueListItem, c As SearchCondition, list As Integer) As Boolean
            Dim e = c.Expression, tv As New TypedValue
            If it.Obj IsNot Nothing AndAlso Not (e.Kind = MFExpressionType.MFExpressionTypePropertyValue AndAlso {1, 2, 3, 5}.Contains(e.PropertyDef)) Then
                Return Match(it.Obj, RepVer(it.Obj), c)
            End If
            If e.Kind = MFExpressionType.MFExpressionTypeTypedValue Then
                If e.ValueList <> D.Type(list).OwnerType Then Return True
                tv.SetValue(MFDataType.MFDatatypeLookup, it.OwnerID)
            ElseIf e.Kind = MFExpressionType.MFExpressionTypePropertyValue Then
                Select Case e.PropertyDef
                    Case 1 : tv.SetValue(MFDataType.MFDatatypeInteger, it.ID)
                    Case 2 : tv.SetValue(MFDataType.MFDatatypeText, it.Name)
                    Case 3 : tv.SetValue(MFDataType.MFDatatypeLookup, it.OwnerID)
                    Case 5 : tv.SetValue(MFDataType.MFDatatypeBoolean, it.Deleted)
                    Case Else : Return True
                End Select
            Else
                Return True
            End If
            Return Test(tv, c.ConditionType, c.TypedValue)
        End Function

        ' ---------------------------------------------------------------- changes

        Public Sub CanEdit(o As ObjRec)
            If U.ReadOnlyUser Then Throw Fail("The user has read-only access to the vault.", &H80070005)
            If Not o.ACL.Allows(U.ID) Then Throw Fail("Access denied.", &H80070005)
        End Sub

        ''' <summary>The object, which must be checked out to this user (its last version is the checked-out one).</summary>
        Public Function CheckedOut(ov As ObjVer) As ObjRec
            Dim o = Obj(ov.Type, ov.ID)
            If o.CheckedOutTo <> U.ID Then Throw Fail("The object is not checked out to you.")
            Return o
        End Function

        ''' <summary>The object with its last version open for changes: the checked-out one, or a new version.</summary>
        Public Function Editable(ov As ObjVer, allowCheckedIn As Boolean) As ObjRec
            Dim o = Obj(ov.Type, ov.ID)
            CanEdit(o)
            If o.CheckedOutTo = U.ID Then Return o
            If o.CheckedOutTo <> 0 Then Throw Fail("The object is checked out to another user.")
            If Not allowCheckedIn Then Throw Fail("The object is not checked out.")
            D.NewVersion(o)
            Return o
        End Function

        Public Sub Touch(v As VerRec)
            VaultData.Touch(v, U.ID, Date.Now)
        End Sub

        Public Shared Function ClientSettable(pdef As PropertyDef, pd As Integer) As Boolean
            Return pdef Is Nothing OrElse pdef.UpdateType = MFUpdateType.MFUpdateTypeNormal OrElse pd = 22
        End Function

        ''' <summary>Puts the client's values in place of the version's own, keeping the server-maintained ones.</summary>
        Public Sub SetProps(v As VerRec, props As IEnumerable(Of PropertyValue))
            Dim kept = v.Props
            v.Props = New List(Of PropertyValue)
            For Each p In props
                If ClientSettable(D.PD(p.PropertyDef), p.PropertyDef) AndAlso v.Prop(p.PropertyDef) Is Nothing Then v.SetProp(p.PropertyDef, p.TypedValue)
            Next
            For Each p In kept
                If v.Prop(p.PropertyDef) Is Nothing AndAlso Not ClientSettable(D.PD(p.PropertyDef), p.PropertyDef) OrElse (p.PropertyDef = 22 AndAlso v.Prop(22) Is Nothing) Then v.Props.Add(p)
            Next
            ' Any property definition with a non-zero automatic value type is treated as a simple
            ' counter: an empty value becomes the largest number stored in any version of any
            ' object, plus one. The real server also supports calculated automatic values, which
            ' this code never produces.
            For Each pdef In D.PDs.Where(Function(x) x.AutomaticValueType <> 0)
                Dim cur = v.Prop(pdef.ID)
                If cur IsNot Nothing AndAlso cur.IsNULL Then
                    Dim nums = D.Objects.SelectMany(Function(o) o.Versions).Select(Function(x) x.Prop(pdef.ID)).Where(Function(x) x IsNot Nothing AndAlso Not x.IsNULL).Select(Function(x) CLng(x.Value))
                    cur.SetValue(pdef.DataType, If(nums.Any(), nums.Max(), 0) + 1)
                End If
            Next
            Touch(v)
        End Sub

        Public Function CreateObject(type As Integer, props As PropertyValues, sfd As Boolean, checkIn As Boolean, acl As AccessControlList) As ObjRec
            Dim t = D.Type(type)
            If Not t.RealObjectType OrElse U.ReadOnlyUser OrElse Not t.AccessControlList.Allows(U.ID) Then Throw Fail("Access denied: cannot create objects of type " & type & ".", &H80070005)
            Dim o As New ObjRec With {.Type = type, .ID = D.Objects.Where(Function(x) x.Type = type).Select(Function(x) x.ID).DefaultIfEmpty(0).Max() + 1,
                .ACL = VaultData.CopyAcl(If(acl, D.NamedAcl(1)))}
            Dim v As New VerRec With {.Version = 1}
            o.Versions.Add(v)
            SetProps(v, props)
            Dim now As New TypedValue, by As New TypedValue, sfdValue As New TypedValue
            now.SetValue(MFDataType.MFDatatypeTimestamp, Date.Now)
            by.SetValue(MFDataType.MFDatatypeLookup, U.ID)
            sfdValue.SetValue(MFDataType.MFDatatypeBoolean, sfd)
            v.SetProp(20, now) : v.SetProp(25, by)
            If v.Prop(22) Is Nothing Then v.SetProp(22, sfdValue)
            If Not checkIn Then o.CheckedOutTo = U.ID : o.Host = Host
            D.Objects.Add(o)
            Return o
        End Function

        ''' <summary>Finds a file version anywhere in the vault; missing ones fail with 0x80040001.</summary>
        Public Function FindFile(id As Integer, version As Integer) As FileRec
            For Each o In D.Objects
                For Each v In o.Versions
                    Dim f = v.Files.FirstOrDefault(Function(x) x.ID = id AndAlso x.Version = version)
                    If f IsNot Nothing Then Return f
                Next
            Next
            Throw Fail("File " & id & " version " & version & " not found.", &H80040001)
        End Function

        ''' <summary>The file in this user's checked-out version of some object.</summary>
        Public Function CheckedOutFile(id As Integer) As FileRec
            For Each o In D.Objects.Where(Function(x) x.CheckedOutTo = U.ID)
                Dim f = o.Last.Files.FirstOrDefault(Function(x) x.ID = id)
                If f IsNot Nothing Then Touch(o.Last) : Return f
            Next
            Throw Fail("File " & id & " is not in an object checked out to you.", &H80040001)
        End Function
    End Class

End Namespace
