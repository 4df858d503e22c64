' Stand-in for the document server's COM API (namespace MFilesAPI): the in-memory server behind it.
' One server per process, loaded from the data file named by the appSetting "MFilesAPIData" (relative
' to the application's base directory) or else by the environment variable MFILESAPI_DATA.
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Namespace MFilesAPI

    Friend Class UserRec
        Public ID As Integer, Login, Password, Name, Domain As String, ReadOnlyUser, External As Boolean
    End Class

    Friend Class FileRec
        Public ID, Version As Integer, Title, Ext As String, Data As Byte(), Changed As Date
        Public Function Copy() As FileRec
            Return New FileRec With {.ID = ID, .Version = Version + 1, .Title = Title, .Ext = Ext, .Data = Data, .Changed = Changed}
        End Function
        Public Function Info() As ObjectFile
            Return New ObjectFile With {.ID = ID, .Version = Version, .Title = Title, .Extension = Ext, .LogicalSize = Data.Length, .ChangeTimeUtc = Changed}
        End Function
    End Class

    Friend Class VerRec
        Public Version As Integer
        Public Props As New List(Of PropertyValue)
        Public Files As New List(Of FileRec)
        Public Function Prop(pd As Integer) As TypedValue
            Dim p = Props.FirstOrDefault(Function(x) x.PropertyDef = pd)
            Return If(p Is Nothing, Nothing, p.TypedValue)
        End Function
        Public Sub SetProp(pd As Integer, tv As TypedValue)
            Props.RemoveAll(Function(x) x.PropertyDef = pd)
            If tv IsNot Nothing Then Props.Add(New PropertyValue With {.PropertyDef = pd, .TypedValue = tv.Clone()})
        End Sub
    End Class

    Friend Class ObjRec
        Public Type, ID, CheckedOutTo As Integer, Host As String = "", Deleted As Boolean
        Public Versions As New List(Of VerRec)
        Public ACL As AccessControlList
        Public Folders As New List(Of Integer)
        Public ReadOnly Property Last As VerRec
            Get
                Return Versions(Versions.Count - 1)
            End Get
        End Property
    End Class

    Friend Class FolderRec
        Public ID, Parent As Integer, Name As String
    End Class

    Friend Class StateRec
        Public ID As Integer, Name As String, NextStates As List(Of Integer)
    End Class

    Friend Class Server
        Private Shared s_instance As Server
        Public Shared ReadOnly Lock As New Object
        Public Users As New List(Of UserRec)
        Public Vaults As New List(Of VaultData)
        Public MaxResults As Integer

        Public Shared ReadOnly Property Instance As Server
            Get
                SyncLock Lock
                    If s_instance Is Nothing Then s_instance = New Server(DataPath())
                    Return s_instance
                End SyncLock
            End Get
        End Property

        Private Shared Function DataPath() As String
            Dim p = System.Configuration.ConfigurationManager.AppSettings("MFilesAPIData")
            If String.IsNullOrEmpty(p) Then p = Environment.GetEnvironmentVariable("MFILESAPI_DATA")
            If String.IsNullOrEmpty(p) Then Throw New InvalidOperationException("No data file: set the appSetting MFilesAPIData or the environment variable MFILESAPI_DATA.")
            If Not Path.IsPathRooted(p) Then p = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, p)
            Return p
        End Function

        Private Sub New(file As String)
            Dim root = XElement.Load(file)
            MaxResults = If(root.@maxresults Is Nothing, 500, CInt(root.@maxresults))
            For Each u In root.Elements("user")
                Users.Add(New UserRec With {.ID = CInt(u.@id), .Login = u.@login, .Password = u.@password, .Name = If(u.@name, ""),
                    .Domain = If(u.@domain, ""), .ReadOnlyUser = u.@readonly = "true", .External = u.@external = "true"})
            Next
            For Each v In root.Elements("vault")
                Vaults.Add(New VaultData(Me, v, root.Element("structure")))
            Next
        End Sub
    End Class

    Friend Module Util
        Friend Function Fail(msg As String, Optional hr As Integer = &H8004000B) As Exception
            Return New COMException(msg, hr)
        End Function

        Friend Function IdList(s As String) As List(Of Integer)
            If String.IsNullOrEmpty(s) Then Return New List(Of Integer)
            Return s.Split(","c).Select(Function(x) CInt(x.Trim())).ToList()
        End Function

        ''' <summary>A typed value from the data file's text form.</summary>
        Friend Function FromText(dt As MFDataType, s As String) As TypedValue
            Dim tv As New TypedValue
            Dim inv = CultureInfo.InvariantCulture
            Select Case dt
                Case MFDataType.MFDatatypeLookup, MFDataType.MFDatatypeMultiSelectLookup
                    tv.SetValue(dt, IdList(s).Cast(Of Object).ToArray())
                Case MFDataType.MFDatatypeFloating : tv.SetValue(dt, Double.Parse(s, inv))
                Case MFDataType.MFDatatypeBoolean : tv.SetValue(dt, Boolean.Parse(s))
                Case MFDataType.MFDatatypeDate, MFDataType.MFDatatypeTimestamp, MFDataType.MFDatatypeTime
                    tv.SetValue(dt, Date.Parse(s, inv))
                Case Else : tv.SetValue(dt, s)
            End Select
            Return tv
        End Function

        ''' <summary>An expression from its text form: pd:N, status:N, tv:N or any (full text with the given flags).</summary>
        Friend Function ParseExpr(s As String, flags As String) As Expression
            Dim e As New Expression
            Dim p = s.Split(":"c)
            Select Case p(0)
                Case "pd" : e.DataPropertyValuePropertyDef = CInt(p(1))
                Case "status" : e.DataStatusValueType = CType(CInt(p(1)), MFStatusType)
                Case "tv" : e.DataTypedValueValueList = CInt(p(1))
                Case Else : e.SetAnyFieldExpression(CType(CInt(If(flags, "805306368")), MFFullTextSearchFlags))
            End Select
            Return e
        End Function

        Friend Function ParseCond(x As XElement) As SearchCondition
            Dim c As New SearchCondition With {.Expression = ParseExpr(x.@on, x.@flags)}
            c.ConditionType = If(x.@op = "contains", MFConditionType.MFConditionTypeContains, If(x.@op = "wildcard", MFConditionType.MFConditionTypeMatchesWildcardPattern, MFConditionType.MFConditionTypeEqual))
            c.TypedValue = FromText(CType(CInt(If(x.@dt, "1")), MFDataType), x.@value)
            Return c
        End Function

        Friend Function Acl(editors As String, named As Integer) As AccessControlList
            Return New AccessControlList With {.Editors = If(editors Is Nothing, Nothing, IdList(editors)), .NamedACLID = named}
        End Function

        Friend Function IsImage(ext As String) As Boolean
            Return {"png", "jpg", "jpeg", "gif", "bmp"}.Contains(LCase(ext))
        End Function

        Friend Function Png(bmp As Bitmap) As Byte()
            Using ms As New MemoryStream
                bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                bmp.Dispose()
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>A plain icon: a page-like square in the type's colour.</summary>
        Friend Function MakeIcon(hex As String, w As Integer, h As Integer) As Byte()
            ' The square drawn here in the type's colour replaces the icon configured for the type
            ' in the vault, which is what the M-Files API's ObjType.GetIconAsPNG returns;
            ' Thumbnail likewise produces PNG from the stored bytes rather than a server-rendered
            ' preview.
            Dim bmp As New Bitmap(Math.Max(w, 1), Math.Max(h, 1))
            Using g = Graphics.FromImage(bmp), b As New SolidBrush(ColorTranslator.FromHtml(If(hex, "#808080")))
                g.Clear(Color.Transparent)
                g.FillRectangle(b, w \ 8, 0, w - w \ 4, h - 1)
                g.DrawRectangle(Pens.Black, w \ 8, 0, w - w \ 4 - 1, h - 1)
                g.FillRectangle(Brushes.White, w \ 4, h \ 4, w \ 2, Math.Max(h \ 8, 1))
            End Using
            Return Png(bmp)
        End Function

        ''' <summary>The image scaled to fit w x h, as PNG.</summary>
        Friend Function Thumbnail(data As Byte(), w As Integer, h As Integer) As Byte()
            Using src = Image.FromStream(New MemoryStream(data))
                Dim f = Math.Min(w / src.Width, h / src.Height)
                Dim bmp As New Bitmap(Math.Max(CInt(src.Width * f), 1), Math.Max(CInt(src.Height * f), 1))
                Using g = Graphics.FromImage(bmp)
                    g.DrawImage(src, 0, 0, bmp.Width, bmp.Height)
                End Using
                Return Png(bmp)
            End Using
        End Function
    End Module

End Namespace
