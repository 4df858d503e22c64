' Stand-in for the document server's COM API (namespace MFilesAPI): the server application, the
' vault session and its operation groups. Every call runs under one lock on the shared server.
Imports System.IO
Imports System.Xml.Linq

Namespace MFilesAPI

    Friend Module Locking
        Friend Function Locked(Of T)(f As Func(Of T)) As T
            SyncLock Server.Lock
                Return f()
            End SyncLock
        End Function
        Friend Sub Locked(a As Action)
            SyncLock Server.Lock
                a()
            End SyncLock
        End Sub
    End Module

    Public Class MFilesServerApplication
        Private m_user As UserRec, m_host As String

        ''' <summary>
        ''' ProtocolSequence, NetworkAddress and Endpoint are ignored. Every connection reaches the
        ''' in-process Server.Instance, whereas the real method connects to the server at the given
        ''' address.
        ''' </summary>
        Public Function Connect(AuthType As MFAuthType, UserName As String, Password As String, Domain As String, ProtocolSequence As String, NetworkAddress As String, Endpoint As String, LocalComputerName As String, AllowAnonymousConnection As Boolean) As MFServerConnection
            Dim windows = AuthType = MFAuthType.MFAuthTypeSpecificWindowsUser
            m_user = Locked(Function() Server.Instance.Users.FirstOrDefault(Function(u) String.Equals(u.Login, UserName, StringComparison.OrdinalIgnoreCase) AndAlso u.Password = Password AndAlso
                (If(windows, u.Domain <> "" AndAlso String.Equals(u.Domain, If(Domain, ""), StringComparison.OrdinalIgnoreCase), u.Domain = ""))))
            ' Unknown credentials give an anonymous connection, which sees no vaults, where one is allowed.
            If m_user Is Nothing AndAlso AllowAnonymousConnection Then Return MFServerConnection.MFServerConnectionAnonymous
            If m_user Is Nothing Then Throw Fail("Authentication failed: wrong user name, domain or password.", &H80070005)
            m_host = LocalComputerName
            Return MFServerConnection.MFServerConnectionAuthenticated
        End Function

        Public Function GetVaults() As VaultsOnServer
            Dim r As New VaultsOnServer
            If m_user IsNot Nothing Then
                r.L = Locked(Function() Server.Instance.Vaults.Where(Function(v) v.UserIDs.Contains(m_user.ID)).Select(Function(v) New VaultOnServer With {.GUID = v.GUID, .Name = v.Name, .S = New Sess With {.D = v, .U = m_user, .Host = m_host}}).ToList())
            End If
            Return r
        End Function
    End Class

    Public Class VaultOnServer
        Friend S As Sess
        Public Property GUID As String
        Public Property Name As String
        Public Function LogIn() As Vault
            Return New Vault(S)
        End Function
    End Class

    Public Class SessionInfo
        Friend S As Sess
        Public ReadOnly Property ProductMode As MFProductMode
            Get
                Return If(S.D.Express, MFProductMode.MFProductModeExpress, MFProductMode.MFProductModeFull)
            End Get
        End Property
        Public ReadOnly Property InternalUser As Boolean
            Get
                Return Not S.U.External
            End Get
        End Property
        Public Function CheckObjectTypeAccess(ObjectTypeAccessControlList As AccessControlList, DesiredObjectTypeAccess As MFObjectTypeAccess) As Boolean
            ' DesiredObjectTypeAccess is ignored. Any access is granted when the user is not
            ' read-only and the list is Nothing or allows the user, whereas the real method checks
            ' the requested right. CheckPropertyDefAccess likewise ignores
            ' DesiredPropertyDefAccess.
            Return Not S.U.ReadOnlyUser AndAlso (ObjectTypeAccessControlList Is Nothing OrElse ObjectTypeAccessControlList.Allows(S.U.ID))
        End Function
        Public Function CheckPropertyDefAccess(PropertyDefAccessControlList As AccessControlList, DesiredPropertyDefAccess As MFPropertyDefAccess) As Boolean
            Return PropertyDefAccessControlList Is Nothing OrElse PropertyDefAccessControlList.Allows(S.U.ID)
        End Function
    End Class

    Public Class Vault
        Private ReadOnly S As Sess
        Private m_loggedIn As Boolean = True

        Friend Sub New(s As Sess)
            Me.S = s
            SessionInfo = New SessionInfo With {.S = s}
            ObjectOperations = New VaultObjectOperations With {.S = s}
            ObjectPropertyOperations = New VaultObjectPropertyOperations With {.S = s}
            ObjectFileOperations = New VaultObjectFileOperations With {.S = s}
            ObjectSearchOperations = New VaultObjectSearchOperations With {.S = s}
            ObjectTypeOperations = New VaultObjectTypeOperations With {.S = s}
            PropertyDefOperations = New VaultPropertyDefOperations With {.S = s}
            ValueListOperations = New VaultValueListOperations With {.S = s}
            ValueListItemOperations = New VaultValueListItemOperations With {.S = s}
            ClassOperations = New VaultClassOperations With {.S = s}
            ClassGroupOperations = New VaultClassGroupOperations With {.S = s}
            WorkflowOperations = New VaultWorkflowOperations With {.S = s}
            ViewOperations = New VaultViewOperations With {.S = s}
            UserOperations = New VaultUserOperations With {.S = s}
            NamedACLOperations = New VaultNamedACLOperations With {.S = s}
            TraditionalFolderOperations = New VaultTraditionalFolderOperations With {.S = s}
        End Sub

        Public ReadOnly Property LoggedIn As Boolean
            Get
                Return m_loggedIn
            End Get
        End Property
        Public ReadOnly Property ReadOnlyAccess As Boolean
            Get
                Return S.U.ReadOnlyUser
            End Get
        End Property
        Public ReadOnly Property SessionInfo As SessionInfo
        Public Function GetGUID() As String
            Return S.D.GUID
        End Function
        Public Sub LogOutSilent()
            ' Logging out here only turns LoggedIn to False. The operation groups keep working on
            ' the same session, unlike the real API, where calls fail after logout.
            m_loggedIn = False
        End Sub
        Public Sub ChangePassword(OldPassword As String, NewPassword As String)
            Locked(Sub()
                       If S.U.Password <> OldPassword Then Throw Fail("The old password is wrong.", &H80070005)
                       S.U.Password = NewPassword
                   End Sub)
        End Sub
        Public ReadOnly Property ObjectOperations As VaultObjectOperations
        Public ReadOnly Property ObjectPropertyOperations As VaultObjectPropertyOperations
        Public ReadOnly Property ObjectFileOperations As VaultObjectFileOperations
        Public ReadOnly Property ObjectSearchOperations As VaultObjectSearchOperations
        Public ReadOnly Property ObjectTypeOperations As VaultObjectTypeOperations
        Public ReadOnly Property PropertyDefOperations As VaultPropertyDefOperations
        Public ReadOnly Property ValueListOperations As VaultValueListOperations
        Public ReadOnly Property ValueListItemOperations As VaultValueListItemOperations
        Public ReadOnly Property ClassOperations As VaultClassOperations
        Public ReadOnly Property ClassGroupOperations As VaultClassGroupOperations
        Public ReadOnly Property WorkflowOperations As VaultWorkflowOperations
        Public ReadOnly Property ViewOperations As VaultViewOperations
        Public ReadOnly Property UserOperations As VaultUserOperations
        Public ReadOnly Property NamedACLOperations As VaultNamedACLOperations
        Public ReadOnly Property TraditionalFolderOperations As VaultTraditionalFolderOperations
    End Class

    Public MustInherit Class VaultOperations
        Friend S As Sess
    End Class

    Public Class VaultObjectOperations : Inherits VaultOperations
        Implements IVaultObjectOperations
        Public Function GetObjectInfo(ObjVer As ObjVer, Optional LatestVersion As Boolean = False, Optional UpdateFromServer As Boolean = False) As ObjectVersion Implements IVaultObjectOperations.GetObjectInfo
            Return Locked(Function() S.OV(S.Obj(ObjVer.Type, ObjVer.ID), S.Ver(ObjVer, LatestVersion)))
        End Function
        Public Function GetHistory(ObjID As ObjID) As ObjectVersions
            Return Locked(Function()
                              Dim o = S.Obj(ObjID.Type, ObjID.ID)
                              Return New ObjectVersions With {.L = o.Versions.AsEnumerable().Reverse().Select(Function(v) S.OV(o, v)).ToList()}
                          End Function)
        End Function
        Public Function GetRelationships(ObjVer As ObjVer, Mode As MFRelationshipsMode) As ObjectVersions
            Return Locked(Function()
                              Dim o = S.Obj(ObjVer.Type, ObjVer.ID), r As New List(Of ObjRec)
                              If (Mode And MFRelationshipsMode.MFRelationshipsModeFromThisObject) <> 0 Then r.AddRange(S.RefsFrom(S.Ver(ObjVer, False)))
                              If (Mode And MFRelationshipsMode.MFRelationshipsModeToThisObject) <> 0 Then r.AddRange(S.RefsTo(o))
                              Return S.OVs(r.Distinct())
                          End Function)
        End Function
        Public Function GetCollectionMembers(ObjVer As ObjVer) As ObjectVersions
            Return Locked(Function()
                              Dim v = S.Ver(ObjVer, False)
                              Dim ids = Function(pd As Integer) If(v.Prop(pd) Is Nothing, New List(Of Integer), v.Prop(pd).LookupIDs)
                              Return S.OVs(S.D.Objects.Where(Function(o) Not o.Deleted AndAlso (o.Type = 0 AndAlso ids(46).Contains(o.ID) OrElse o.Type = 9 AndAlso ids(47).Contains(o.ID))))
                          End Function)
        End Function
        Public Function GetObjectPermissions(ObjVer As ObjVer) As ObjectVersionPermissions
            Return Locked(Function()
                              Dim a = S.Obj(ObjVer.Type, ObjVer.ID).ACL
                              Return New ObjectVersionPermissions With {.CustomACL = a.NamedACLID = 0, .AccessControlList = a,
                                  .NamedACL = S.D.ACLs.FirstOrDefault(Function(n) n.ID = a.NamedACLID)}
                          End Function)
        End Function
        Public Function CheckIn(ObjVer As ObjVer) As ObjectVersion
            Return Locked(Function()
                              Dim o = S.CheckedOut(ObjVer)
                              o.CheckedOutTo = 0
                              S.Touch(o.Last)
                              Return S.OV(o, o.Last)
                          End Function)
        End Function
        Public Function CheckOut(ObjID As ObjID) As ObjectVersion
            Return Locked(Function()
                              Dim o = S.Obj(ObjID.Type, ObjID.ID)
                              S.CanEdit(o)
                              If o.CheckedOutTo <> 0 AndAlso o.CheckedOutTo <> S.U.ID Then Throw Fail("The object is checked out to another user.")
                              If o.CheckedOutTo = 0 Then S.D.NewVersion(o) : o.CheckedOutTo = S.U.ID : o.Host = S.Host
                              Return S.OV(o, o.Last)
                          End Function)
        End Function
        Public Function UndoCheckout(ObjVer As ObjVer) As ObjectVersion
            Return Locked(Function()
                              Dim o = S.CheckedOut(ObjVer)
                              o.Versions.RemoveAt(o.Versions.Count - 1)
                              o.CheckedOutTo = 0
                              If o.Versions.Count = 0 Then S.D.Objects.Remove(o) : Return Nothing
                              Return S.OV(o, o.Last)
                          End Function)
        End Function
        Public Sub RemoveObject(ObjID As ObjID)
            Locked(Sub()
                       Dim o = S.Obj(ObjID.Type, ObjID.ID)
                       S.CanEdit(o)
                       If o.CheckedOutTo <> 0 AndAlso o.CheckedOutTo <> S.U.ID Then Throw Fail("The object is checked out to another user.")
                       o.Deleted = True
                   End Sub)
        End Sub
        Public Function CreateNewObjectEx(ObjectType As Integer, Properties As PropertyValues, Optional SourceFiles As SourceObjectFiles = Nothing, Optional SFD As Boolean = False, Optional CheckIn As Boolean = True, Optional AccessControlList As AccessControlList = Nothing) As ObjectVersionAndProperties
            Return Locked(Function() S.OVAP(S.CreateObject(ObjectType, Properties, SFD, CheckIn, AccessControlList)))
        End Function
        Public Sub SetSingleFileObject(ObjVer As ObjVer, SingleFile As Boolean)
            Locked(Sub()
                       Dim tv As New TypedValue
                       tv.SetValue(MFDataType.MFDatatypeBoolean, SingleFile)
                       Dim o = S.CheckedOut(ObjVer)
                       If SingleFile AndAlso o.Last.Files.Count <> 1 Then Throw Fail("Only a document with exactly one file can be a single-file document.")
                       o.Last.SetProp(22, tv)
                   End Sub)
        End Sub
        Public Function ChangePermissionsToNamedACL(ObjVer As ObjVer, NamedACL As Integer, ChangeAllVersions As Boolean) As ObjectVersion
            Return Locked(Function()
                              Dim o = S.Obj(ObjVer.Type, ObjVer.ID)
                              S.CanEdit(o)
                              o.ACL = VaultData.CopyAcl(S.D.NamedAcl(NamedACL))
                              Return S.OV(o, S.RepVer(o))
                          End Function)
        End Function
        Public Function GetThumbnailAsBytes(ObjVer As ObjVer, FileVer As FileVer, Width As Integer, Height As Integer, GetFileIconThumbnailIfRealThumbnailNotAvailable As Boolean) As Byte()
            Return Locked(Function()
                              Dim v = S.Ver(ObjVer, False)
                              Dim f = v.Files.FirstOrDefault(Function(x) x.ID = FileVer.ID AndAlso (FileVer.Version = -1 OrElse x.Version = FileVer.Version))
                              If f Is Nothing AndAlso FileVer.ID = -1 Then f = v.Files.FirstOrDefault()
                              If f IsNot Nothing AndAlso IsImage(f.Ext) Then
                                  Try
                                      Return Thumbnail(f.Data, Width, Height)
                                  Catch ex As ArgumentException
                                  End Try
                              End If
                              If Not GetFileIconThumbnailIfRealThumbnailNotAvailable Then Return Nothing
                              Return MakeIcon(S.D.Type(ObjVer.Type).IconColor, Width, Height)
                          End Function)
        End Function
    End Class

    Public Class VaultObjectPropertyOperations : Inherits VaultOperations
        Implements IVaultObjectPropertyOperations
        Public Function GetProperties(ObjVer As ObjVer, Optional UpdateFromServer As Boolean = False) As PropertyValues Implements IVaultObjectPropertyOperations.GetProperties
            Return Locked(Function() S.Props(S.Ver(ObjVer, False)))
        End Function
        Public Function GetPropertiesForDisplay(ObjVer As ObjVer, Optional UpdateFromServer As Boolean = False) As PropertyValuesForDisplay Implements IVaultObjectPropertyOperations.GetPropertiesForDisplay
            Return Locked(Function()
                              Dim r As New PropertyValuesForDisplay
                              For Each p In S.Props(S.Ver(ObjVer, False)).Where(Function(x) x.PropertyDef <> 22)
                                  Dim d = S.D.PD(p.PropertyDef)
                                  r.L.Add(New PropertyValueForDisplay With {.PropertyDef = p.PropertyDef, .PropertyDefName = If(d Is Nothing, CStr(p.PropertyDef), d.Name),
                                      .DisplayValue = p.TypedValue.DisplayValue.Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf), .DataType = p.TypedValue.DataType,
                                      .ContentType = If(d Is Nothing, MFContentType.MFContentTypeGeneric, d.ContentType), .PropertyValue = p})
                              Next
                              Return r
                          End Function)
        End Function
        Public Function GetProperty(ObjVer As ObjVer, PropertyDef As Integer) As PropertyValue
            Return Locked(Function() S.Props(S.Ver(ObjVer, False)).SearchForProperty(PropertyDef))
        End Function
        Public Function GetPropertiesOfMultipleObjects(ObjectVersions As ObjVers) As PropertyValuesOfMultipleObjects
            Return New PropertyValuesOfMultipleObjects With {.L = ObjectVersions.Select(Function(ov) GetProperties(ov)).ToList()}
        End Function
        Public Function GetWorkflowState(ObjVer As ObjVer, Optional UpdateFromServer As Boolean = False) As ObjectVersionWorkflowState
            Return Locked(Function()
                              Dim v = S.Ver(ObjVer, False), r As New ObjectVersionWorkflowState
                              For Each p In {r.Workflow, r.State, r.VersionComment}
                                  Dim tv = v.Prop(p.PropertyDef)
                                  If tv IsNot Nothing Then p.TypedValue = S.ResolveProp(New PropertyValue With {.PropertyDef = p.PropertyDef, .TypedValue = tv}).TypedValue
                              Next
                              Return r
                          End Function)
        End Function
        Public Function SetWorkflowState(ObjVer As ObjVer, WorkflowState As ObjectVersionWorkflowState) As ObjectVersionAndProperties
            Return Locked(Function()
                              Dim o = S.Editable(ObjVer, True), v = o.Last
                              Dim wf = WorkflowState.Workflow.TypedValue, st = WorkflowState.State.TypedValue
                              If wf.IsNULL Then
                                  v.SetProp(38, Nothing) : v.SetProp(39, Nothing)
                              Else
                                  If Not st.IsNULL AndAlso Not S.D.States(wf.LookupIDs(0)).Any(Function(x) x.ID = st.LookupIDs(0)) Then Throw Fail("The state does not belong to the workflow.")
                                  v.SetProp(38, wf) : v.SetProp(39, If(st.IsNULL, Nothing, st))
                              End If
                              If Not WorkflowState.VersionComment.TypedValue.IsNULL Then v.SetProp(33, WorkflowState.VersionComment.TypedValue)
                              S.Touch(v)
                              Return S.OVAP(o)
                          End Function)
        End Function
        Public Function SetAllProperties(ObjVer As ObjVer, AllowModifyingCheckedInObject As Boolean, PropertyValues As PropertyValues) As ObjectVersionAndProperties
            Return Locked(Function()
                              Dim o = S.Editable(ObjVer, AllowModifyingCheckedInObject)
                              S.SetProps(o.Last, PropertyValues)
                              Return S.OVAP(o)
                          End Function)
        End Function
        Public Function SetVersionComment(ObjVer As ObjVer, VersionComment As PropertyValue) As ObjectVersionAndProperties
            Return Locked(Function()
                              Dim o = S.Editable(ObjVer, True)
                              o.Last.SetProp(33, VersionComment.TypedValue)
                              S.Touch(o.Last)
                              Return S.OVAP(o)
                          End Function)
        End Function
        Public Function GetVersionCommentHistory(ObjVer As ObjVer) As VersionComments
            Return Locked(Function()
                              Dim r As New VersionComments
                              For Each v In S.Obj(ObjVer.Type, ObjVer.ID).Versions.AsEnumerable().Reverse().Where(Function(x) x.Prop(33) IsNot Nothing AndAlso x.Prop(33).DisplayValue <> "")
                                  Dim ps = S.Props(v)
                                  r.L.Add(New VersionComment With {.VersionComment = ps.SearchForProperty(33), .LastModifiedBy = ps.SearchForProperty(23), .StatusChanged = ps.SearchForProperty(24)})
                              Next
                              Return r
                          End Function)
        End Function
        Public Function GetPropertiesAsXML(ObjVer As ObjVer, Optional UpdateFromServer As Boolean = False) As String
            Return Locked(Function()
                              Dim o = S.Obj(ObjVer.Type, ObjVer.ID), v = S.Ver(ObjVer, False)
                              Return New XElement("properties", New XAttribute("objtype", o.Type), New XAttribute("objid", o.ID), New XAttribute("objver", v.Version),
                                  S.Props(v).Select(Function(p) New XElement("property", New XAttribute("id", p.PropertyDef), New XAttribute("name", If(S.D.PD(p.PropertyDef)?.Name, "")),
                                      New XAttribute("datatype", CInt(p.TypedValue.DataType)), p.TypedValue.DisplayValue))).ToString()
                          End Function)
        End Function
    End Class

    Public Class VaultObjectFileOperations : Inherits VaultOperations
        Public Function GetFiles(ObjVer As ObjVer) As ObjectFiles
            Return Locked(Function() New ObjectFiles With {.L = S.Ver(ObjVer, False).Files.Select(Function(f) f.Info()).ToList()})
        End Function
        Public Function AddFile(ObjVer As ObjVer, Title As String, Extension As String, SourcePath As String) As FileVer
            Return Locked(Function()
                              Dim o = S.CheckedOut(ObjVer)
                              Dim f As New FileRec With {.ID = S.D.NextFileID, .Version = 1, .Title = Title, .Ext = If(Extension, ""), .Changed = Date.UtcNow,
                                  .Data = If(Not String.IsNullOrEmpty(SourcePath) AndAlso File.Exists(SourcePath), File.ReadAllBytes(SourcePath), New Byte() {})}
                              S.D.NextFileID += 1
                              o.Last.Files.Add(f)
                              S.Touch(o.Last)
                              Return New FileVer With {.ID = f.ID, .Version = f.Version}
                          End Function)
        End Function
        Public Function RemoveFile(ObjVer As ObjVer, FileVer As FileVer) As ObjectVersion
            Return Locked(Function()
                              Dim o = S.CheckedOut(ObjVer)
                              If o.Last.Files.RemoveAll(Function(f) f.ID = FileVer.ID) = 0 Then Throw Fail("File " & FileVer.ID & " not found.", &H80040001)
                              S.Touch(o.Last)
                              Return S.OV(o, o.Last)
                          End Function)
        End Function
        Public Function RenameFile(ObjVer As ObjVer, FileVer As FileVer, Title As String, Extension As String, Optional UpdateSingleFileDocumentTitle As Boolean = True) As ObjectVersion
            Return Locked(Function()
                              Dim o = S.CheckedOut(ObjVer), v = o.Last
                              Dim f = v.Files.FirstOrDefault(Function(x) x.ID = FileVer.ID)
                              If f Is Nothing Then Throw Fail("File " & FileVer.ID & " not found.", &H80040001)
                              f.Title = Title : f.Ext = If(Extension, "")
                              Dim sfd = v.Prop(22)
                              If UpdateSingleFileDocumentTitle AndAlso sfd IsNot Nothing AndAlso Not sfd.IsNULL AndAlso CBool(sfd.Value) Then v.SetProp(0, FromText(MFDataType.MFDatatypeText, Title))
                              S.Touch(v)
                              Return S.OV(o, v)
                          End Function)
        End Function
        Public Sub UploadFile(File As Integer, FileVersion As Integer, FilePath As String)
            Dim data = IO.File.ReadAllBytes(FilePath)
            Locked(Sub()
                       Dim f = S.CheckedOutFile(File)
                       f.Data = data : f.Changed = Date.UtcNow
                   End Sub)
        End Sub
        Public Function UploadFileBlockBegin() As Integer
            Return Locked(Function()
                              Dim id = S.D.NextTransfer
                              S.D.NextTransfer += 1
                              S.D.Transfers(id) = New MemoryStream
                              Return id
                          End Function)
        End Function
        Public Sub UploadFileBlock(UploadID As Integer, TotalSizeInBytes As Long, Offset As Long, Block As Byte())
            Locked(Sub()
                       Dim ms = S.D.Transfers(UploadID)
                       ms.Position = Offset
                       ms.Write(Block, 0, Block.Length)
                   End Sub)
        End Sub
        Public Sub UploadFileCommit(UploadID As Integer, File As Integer, FileVersion As Integer, LogicalSize As Long)
            Locked(Sub()
                       Dim data = S.D.Transfers(UploadID).ToArray()
                       S.D.Transfers.Remove(UploadID)
                       Dim f = S.CheckedOutFile(File)
                       f.Data = data.Take(CInt(Math.Min(LogicalSize, data.Length))).ToArray() : f.Changed = Date.UtcNow
                   End Sub)
        End Sub
        Public Function GetFileSize(FileVer As FileVer) As Long
            Return Locked(Function() CLng(S.FindFile(FileVer.ID, FileVer.Version).Data.Length))
        End Function
        Public Function GetLatestFileVersion(FileID As Integer, AllowCheckedOut As Boolean) As FileVer
            Return Locked(Function()
                              Dim vers = S.D.Objects.SelectMany(Function(o) o.Versions.Where(Function(v) AllowCheckedOut OrElse o.CheckedOutTo = 0 OrElse v IsNot o.Last)) _
                                  .SelectMany(Function(v) v.Files).Where(Function(f) f.ID = FileID).Select(Function(f) f.Version).ToList()
                              If vers.Count = 0 Then Throw Fail("File " & FileID & " not found.", &H80040001)
                              Return New FileVer With {.ID = FileID, .Version = vers.Max()}
                          End Function)
        End Function
        Public Function DownloadFileInBlocks_Begin(File As Integer, FileVersion As Integer) As FileDownloadSession
            Return Locked(Function()
                              Dim f = S.FindFile(File, FileVersion)
                              Dim id = S.D.NextTransfer
                              S.D.NextTransfer += 1
                              S.D.Transfers(id) = New MemoryStream(f.Data, False)
                              Return New FileDownloadSession With {.DownloadID = id, .FileSize = f.Data.Length}
                          End Function)
        End Function
        Public Function DownloadFileInBlocks_ReadBlock(DownloadID As Integer, BlockSize As Integer, Offset As Long) As Byte()
            Return Locked(Function()
                              Dim ms = S.D.Transfers(DownloadID)
                              Dim n = CInt(Math.Max(0, Math.Min(BlockSize, ms.Length - Offset)))
                              Dim buf(n - 1) As Byte
                              ms.Position = Offset
                              ms.Read(buf, 0, n)
                              If Offset + n >= ms.Length Then S.D.Transfers.Remove(DownloadID)
                              Return buf
                          End Function)
        End Function
    End Class

    Public Class VaultObjectSearchOperations : Inherits VaultOperations
        Public Function SearchForObjectsByString(SearchString As String, SortResults As Boolean, FullTextSearchFlags As MFFullTextSearchFlags) As ObjectSearchResults
            Return Locked(Function() S.Results(S.D.Objects.Where(Function(o) Not o.Deleted AndAlso S.FullText(S.RepVer(o), SearchString, FullTextSearchFlags)).ToList(), SortResults))
        End Function
        Public Function SearchForObjectsByConditions(SearchConditions As SearchConditions, SearchFlags As MFSearchFlags, SortResults As Boolean) As ObjectSearchResults
            Return Locked(Function() S.Results(S.Search(SearchConditions.ToList()), SortResults))
        End Function
        Public Function SearchForObjectsByCondition(SearchCondition As SearchCondition, SortResults As Boolean) As ObjectSearchResults
            Return Locked(Function() S.Results(S.Search({SearchCondition}), SortResults))
        End Function
        Public Function SearchForObjectsByExportedSearchConditions(ExportedSearchString As String, SortResults As Boolean) As ObjectSearchResults
            Return Locked(Function() S.Results(S.Search(S.Exported(ExportedSearchString)), SortResults))
        End Function
        Public Function SearchForObjectsByExportedSearchConditionsXML(SearchString As String, SortResults As Boolean) As XMLSearchResult
            Dim r = SearchForObjectsByExportedSearchConditions(SearchString, SortResults)
            Return New XMLSearchResult With {.SearchResult = New XElement("searchresult", New XAttribute("moreresults", r.MoreResults),
                r.ObjectVersions.Select(Function(v) New XElement("object", New XAttribute("objtype", v.ObjVer.Type), New XAttribute("objid", v.ObjVer.ID),
                    New XAttribute("objver", v.ObjVer.Version), New XAttribute("title", v.Title)))).ToString()}
        End Function
    End Class

    Public Class VaultObjectTypeOperations : Inherits VaultOperations
        Public Function GetObjectType(ObjectType As Integer) As ObjType
            Dim t = Locked(Function() S.D.Type(ObjectType))
            If Not t.RealObjectType Then Throw Fail(ObjectType & " is not an object type.")
            Return t
        End Function
        Public Function GetObjectTypes() As ObjTypes
            Return New ObjTypes With {.L = S.D.Types.Where(Function(t) t.RealObjectType).ToList()}
        End Function
    End Class

    Public Class VaultValueListOperations : Inherits VaultOperations
        Public Function GetValueLists() As ObjTypes
            Return New ObjTypes With {.L = S.D.Types.ToList()}
        End Function
        Public Function GetValueList(ValueList As Integer) As ObjType
            Return Locked(Function() S.D.Type(ValueList))
        End Function
    End Class

    Public Class VaultPropertyDefOperations : Inherits VaultOperations
        Public Function GetPropertyDefs() As PropertyDefs
            Return New PropertyDefs With {.L = S.D.PDs.ToList()}
        End Function
    End Class

    Public Class VaultValueListItemOperations : Inherits VaultOperations
        Public Function SearchForValueListItems(ValueList As Integer, SearchConditions As SearchConditions, Optional UpdateFromServer As Boolean = False, Optional RefreshTypeIfExternalValueList As MFExternalDBRefreshType = MFExternalDBRefreshType.MFExternalDBRefreshTypeNone) As ValueListItemSearchResults
            Return Locked(Function() New ValueListItemSearchResults With {.L = S.Items(ValueList).Where(Function(it) SearchConditions.All(Function(c) S.ItemMatch(it, c, ValueList))) _
                .OrderBy(Function(it) it.Name, StringComparer.CurrentCultureIgnoreCase).ToList()})
        End Function
        Public Function AddValueListItem(ValueList As Integer, ValueListItem As ValueListItem, Optional AdministrativeOperation As Boolean = False) As ValueListItem
            Return Locked(Function()
                              Dim t = S.D.Type(ValueList)
                              If t.RealObjectType OrElse t.Builtin IsNot Nothing OrElse Not t.AllowAdding OrElse S.U.ReadOnlyUser OrElse Not t.AccessControlList.Allows(S.U.ID) Then
                                  Throw Fail("Items cannot be added to the value list " & ValueList & ".", &H80070005)
                              End If
                              Dim it As New ValueListItem With {.ID = t.Items.Select(Function(x) x.ID).DefaultIfEmpty(0).Max() + 1, .Name = ValueListItem.Name, .ValueListID = ValueList}
                              t.Items.Add(it)
                              Return it
                          End Function)
        End Function
    End Class

    Public Class VaultClassOperations : Inherits VaultOperations
        Public Function GetObjectClass(ObjectClass As Integer) As ObjectClass
            Dim c = S.D.Classes.FirstOrDefault(Function(x) x.ID = ObjectClass)
            If c Is Nothing Then Throw Fail("Class " & ObjectClass & " not found.")
            Return c.Copy()
        End Function
        Public Function GetObjectClasses(ObjectType As Integer) As ObjectClasses
            Return New ObjectClasses With {.L = S.D.Classes.Where(Function(c) c.ObjectType = ObjectType).Select(Function(c) c.Copy()).ToList()}
        End Function
    End Class

    Public Class VaultClassGroupOperations : Inherits VaultOperations
        Public Function GetClassGroups(ObjectType As Integer) As ClassGroups
            Return New ClassGroups With {.L = S.D.Groups.Where(Function(g) g.ObjectType = ObjectType).ToList()}
        End Function
    End Class

    Public Class VaultWorkflowOperations : Inherits VaultOperations
        Public Function GetWorkflowsAsValueListItems(Optional UpdateFromServer As Boolean = False) As ValueListItems
            Return New ValueListItems With {.L = S.D.Workflows.ToList()}
        End Function
        ''' <summary>The states, each Selectable when reachable from CurrentState (the first one when there is none yet).</summary>
        Public Function GetWorkflowStates(Workflow As Integer, Optional CurrentState As TypedValue = Nothing) As States
            Dim states As List(Of StateRec) = Nothing
            If Not S.D.States.TryGetValue(Workflow, states) Then Throw Fail("Workflow " & Workflow & " not found.")
            Dim cur = If(CurrentState Is Nothing OrElse CurrentState.IsNULL, Nothing, states.FirstOrDefault(Function(x) x.ID = CurrentState.LookupIDs(0)))
            Return New States With {.L = states.Select(Function(x, i) New State With {.ID = x.ID, .Name = x.Name,
                .Selectable = If(cur Is Nothing, i = 0, x Is cur OrElse cur.NextStates.Contains(x.ID))}).ToList()}
        End Function
    End Class

    Public Class VaultViewOperations : Inherits VaultOperations
        ''' <summary>Views under ParentView (-1: the top ones), common or the user's own.</summary>
        Public Function GetViews(Optional ViewCategory As MFViewCategory = MFViewCategory.MFViewCategoryNormal, Optional AllViews As Boolean = False, Optional ParentView As Integer = -1) As Views
            Return New Views With {.L = S.D.ViewDefs.Where(Function(v) If(ParentView = -1, Not v.HasParent, v.Parent = ParentView) AndAlso (v.Common OrElse v.Owner = S.U.ID)).Select(AddressOf Copy).ToList()}
        End Function
        Public Function GetView(View As Integer) As View
            Dim v = S.D.ViewDefs.FirstOrDefault(Function(x) x.ID = View AndAlso (x.Common OrElse x.Owner = S.U.ID))
            If v Is Nothing Then Throw Fail("View " & View & " not found.")
            Return Copy(v)
        End Function
        ''' <summary>A copy whose condition collections can be appended to without changing the stored view.</summary>
        Private Shared Function Copy(v As View) As View
            Dim c As New View With {.ID = v.ID, .Name = v.Name, .Common = v.Common, .Visible = v.Visible, .ViewType = v.ViewType, .SearchFlags = v.SearchFlags,
                .SearchConditions = v.SearchConditions.Clone(), .HasParent = v.HasParent, .Parent = v.Parent, .Owner = v.Owner}
            For Each l In v.Levels
                c.Levels.Add(-1, New ExpressionEx With {.Expression = l.Expression, .Conditions = l.Conditions.Clone(), .FilterLevel = l.FilterLevel})
            Next
            Return c
        End Function
        Public Function GetFolderNameListing(ExpressionEx As ExpressionEx, SearchConditions As SearchConditions, SearchFlags As MFSearchFlags, SortResults As Boolean) As FolderNameListing
            Return Locked(Function()
                              Dim r = S.FolderNames(ExpressionEx, SearchConditions)
                              If SortResults Then r.SortWithExpression(ExpressionEx.Expression)
                              Return r
                          End Function)
        End Function
    End Class

    Public Class VaultUserOperations : Inherits VaultOperations
        Public Function GetUserList() As KeyNamePairs
            Return New KeyNamePairs With {.L = S.Users().Select(Function(u) New KeyNamePair With {.Key = u.ID, .Name = u.Name}).ToList()}
        End Function
    End Class

    Public Class VaultNamedACLOperations : Inherits VaultOperations
        Public Function GetNamedACLs() As NamedACLs
            Return New NamedACLs With {.L = S.D.ACLs.ToList()}
        End Function
    End Class

    Public Class VaultTraditionalFolderOperations : Inherits VaultOperations
        ''' <summary>Sub-folders and objects of a folder (-1: the top folders).</summary>
        Public Function GetTraditionalFolderContents(Folder As Integer) As TraditionalFolderContents
            Return Locked(Function()
                              Dim r As New TraditionalFolderContents
                              r.TraditionalFolders.L = S.D.Folders.Where(Function(f) f.Parent = Folder).Select(Function(f) New TraditionalFolder With {.ID = f.ID, .Name = f.Name,
                                  .HasChildren = S.D.Folders.Any(Function(c) c.Parent = f.ID)}).ToList()
                              r.ObjectVersions = S.OVs(S.D.Objects.Where(Function(o) Not o.Deleted AndAlso o.Folders.Contains(Folder)))
                              Return r
                          End Function)
        End Function
    End Class

    Public Class MFResourceManager
        Private Shared ReadOnly s_strings As Dictionary(Of Integer, String) = Texts.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries) _
            .Select(Function(l) l.Trim().Split({"="c}, 2)).ToDictionary(Function(p) CInt(p(0)), Function(p) p(1))

        ''' <summary>
        ''' LanguageID is ignored, so every language gets the English text below.
        ''' </summary>
        Public Function LoadResourceString(LanguageID As Integer, ResourceID As Integer) As String
            Dim s As String = Nothing
            Return If(s_strings.TryGetValue(ResourceID, s), s, "")
        End Function
        Public Function GetLocaleSpecificDateFormat() As String
            ' Always returns "M/d/yyyy", whereas the real method returns the format of the locale.
            Return "M/d/yyyy"
        End Function

        Private Const Texts As String = "
20026=Authentication failed. Check the user name, the domain and the password.
20032=The vault is unknown or you have no access to it.
20067=You are not logged in.
20279=This vault runs on the Express edition of the document server.
20284=The Express edition does not support web access.
26017=Hyperlink to the object:
26027=Windows user
26092=Enter your user name and password to log in to the document server.
26093=Authentication:
26094=User name:
26095=Password:
26096=Domain:
26097=Log in
26098=Select the vault to log in to:
26099=Type words to find in the names, properties or file contents of documents.
26100=Search
26101=You must log in again to continue.
26103=Do you want to delete the selected document or files?
26104=Open
26105=Check out
26106=Check in
26107=Undo check out
26108=Delete
26109=Show history
26110=Replace content with a file from disk
26111=Convert to multi-file document
26112=Convert to single-file document
26113=Add file
26114=Delete file
26115=Click or drag the file you want to add to this %1.
26116=Name
26117=Size
26119=Version
26120=Document history
26121=Skip
26122=Upload file
26124=Checked out
26126=ID
26127=Version
26128=Show details:
26129=Detailed error description:
26130=Stack:
26131=To change the title of this document, type the new title.
26132=Press Browse to choose the file.
26133=Update file
26134=Cancel
26135=Back to the previous listing
26137=No results to display.
26138=The file you want to upload is empty. Please choose another file.
26139=Refresh
26146=Edit properties
26147=New document
26148=Properties
26149=Class:
26150=Choose a class...
26151=Multi-file document
26152=Single-file document
26153=File extension:
26154=OK
26155=More properties
26156=The class is not set.
26157=The field ""%s"" is required.
26158=The value of the field ""%s"" is not valid.
26159=Yes
26160=No
26161=New value
26162=More properties
26163=Available properties:
26164=Add
26165=Close
26166=Refresh the list
26167=Add a value to the value list
26168=Add a field
26169=Remove
26170=Permissions
26171=Custom
26226=Choose the users who will be notified when this object changes.
26243=No files have been uploaded.
26378=Check in immediately
26379=Add the files of the new document, then continue to its properties.
26380=A file with this name already exists.
26381=Source files
26382=Check in
26383=Check in
26384=The file %s will be replaced.
26385=Replace
26386=New name of the file:
26387=Rename file
26388=You are not allowed to change your password.
26389=Modify files
26390=Modify files
26391=Select the files for the object.
26392=To add files, choose the file and press 'Upload file'.
26393=Last modified:
26394=Size:
26395=Add files
26397=Show sub-objects
26398=Sub-objects
26399=Search within this folder
26537=Do you want to undo your check out? Any changes you have made to your file will be lost.
26555=The passwords do not match.
26987=Relationships
26988=Set filter
26989=Collection members
26990=Show members
26991=(hidden)
27016=Search in metadata
27017=Search in file contents
27018=Search in metadata and file contents
27019=Thumbnails
27020=Details
27021=New
27022=View and modify
27023=Operations
27024=Open
27025=Workflow
27026=Assignment
27027=Comment
27028=Comments
27029=Comment:
27030=Comment history:
27031=Workflow
27032=Workflow:
27033=State:
27036=Remove
27042=New
27043=Workflow
27045=Monitoring
27046=Monitored by:
27047=(version %s)
27048=The selected workflow and state do not go together.
27049=(deleted)
27050=Add users
27051=Not all results are displayed.
27053=Old password:
27054=New password:
27055=Confirm new password:
27056=Change password
27057=Log out
27070=The document is checked out. You are opening the latest checked-in version.
27088=<automatic>
30000=GARTANO Web Access
30003=Get hyperlink
30006=Open in explorer
30007=Status
"
    End Class

End Namespace
