Imports System
Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.SessionState
Imports System.IO
Imports MFilesAPI

''' <summary>
''' This holds the files a session has queued for check-in. Each instance saves into its own
''' folder, &lt;upload dir&gt;/&lt;SessionID&gt;/&lt;n&gt;, where n comes from a per-session
''' counter, so two instances in one session never share a folder.
''' </summary>
Public Class CMFUploadedFiles

    Private m_arrUploadedFiles As New List(Of CMFUploadedFile)
    Private m_szRootDirectory As String = ""
    Private m_lNextFileName As Long = 0
    Private m_arrDeletedAssociatedFiles As New List(Of FileVer)
    Private Const UPLOAD_DIRECTORY As String = "MFUpload"

    Public Sub New()

        Dim httpCurrentContext As HttpContext = HttpContext.Current
        If IsNothing(httpCurrentContext) Then
            Err.Raise(514, "No HTTP context available.")
        End If

        'get uploadSession
        Dim lCurrentUploadSession As Long = GetNextUploadSession(httpCurrentContext.Session)
        ' The application entry set by Initialize must exist before this runs. CreateDirectory
        ' also creates the SessionID folder if needed.
        SetRootDirectory(httpCurrentContext, lCurrentUploadSession)
        Directory.CreateDirectory(m_szRootDirectory)
    End Sub

    Public Function AddFile(ByRef hpf As HttpPostedFile) As Boolean

        Dim httpCurrentContext As HttpContext = HttpContext.Current
        If IsNothing(httpCurrentContext) Then
            Err.Raise(514, "No HTTP context available.")
        End If

        ' Note: IE gives the full path on the client machine.  However, it is not clear
        '       that some (all?) workgroup-enabled Netscapes will support this.
        Dim lIndex As Integer = hpf.FileName.LastIndexOf("\") ' 0-index location of where to start
        Dim szShortFileName As String = ""
        If lIndex <> -1 Then
            szShortFileName = hpf.FileName.Substring(lIndex + 1)
        Else
            szShortFileName = hpf.FileName
        End If

        ' Fields exist, so now add the file.

        Dim bFound As Boolean = False
        ' Names must be unique within the set. A second file with the same name is not saved,
        ' and the method returns False.
        For Each oUploadedFile As CMFUploadedFile In m_arrUploadedFiles
            If oUploadedFile.FileName = szShortFileName Then
                bFound = True
                Exit For
            End If
        Next

        Dim bAdded As Boolean = False


        If (bFound = False) Then
            Dim lNextFileNameIndex As Long = GetNextFileNameIndex()

            ' Save file to modules file directory.
            Dim szFileName As String = RootDirectory + "/" + CStr(lNextFileNameIndex) + ".file"
            hpf.SaveAs(szFileName)

            Dim upFile As New CMFUploadedFile(szFileName, szShortFileName)
            m_arrUploadedFiles.Add(upFile)
            bAdded = True
        End If

        Return bAdded

    End Function

    ''' <summary>
    ''' Adds a file associated with the specified ObjectFile to the upload.
    ''' </summary>
    ''' <param name="oObjVer"></param>
    ''' <param name="oFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddFile(ByRef oObjVer As ObjVer, ByRef oFile As ObjectFile) As Boolean

        Dim szFileName As String = ""

        ' The name is looked up as a vault-backed entry stores it: with the dot, even without an
        ' extension. Nothing is written to disk for a vault-backed entry.
        If (Not String.IsNullOrEmpty(oFile.Extension)) = True Then
            szFileName = oFile.Title + "." + oFile.Extension
        Else
            szFileName = oFile.Title + "."
        End If

        Dim bFound As Boolean = False
        For Each oUploadedFile As CMFUploadedFile In m_arrUploadedFiles
            If oUploadedFile.FileName = szFileName Then
                bFound = True
                Exit For
            End If
        Next

        Dim bAdded As Boolean = False

        If (bFound = False) Then
            Dim upFile As New CMFUploadedFile(oObjVer, oFile)
            m_arrUploadedFiles.Add(upFile)
            bAdded = True
        End If

        Return bAdded

    End Function

    Public Function ReplaceSourceFile(ByVal iIndex As Integer, ByRef hpf As HttpPostedFile) As Boolean

        Dim httpCurrentContext As HttpContext = HttpContext.Current
        If IsNothing(httpCurrentContext) Then
            Err.Raise(514, "No HTTP context available.")
        End If

        ' Note: IE gives the full path on the client machine.  However, it is not clear
        '       that some (all?) workgroup-enabled Netscapes will support this.
        Dim lIndex As Integer = hpf.FileName.LastIndexOf("\") ' 0-index location of where to start

        Dim szShortFileName As String = ""
        If lIndex <> -1 Then
            szShortFileName = hpf.FileName.Substring(lIndex + 1)
        Else
            szShortFileName = hpf.FileName
        End If

        ' Fields exist, so now add the file.
        Dim bFound As Boolean = False
        Dim iFileIndex As Integer = 0
        For Each oUploadedFile As CMFUploadedFile In m_arrUploadedFiles
            ' The entry keeps its title and takes the upload's extension; that name must be free.
            ' The entry being replaced is skipped, so keeping its own current name is allowed.
            If oUploadedFile.FileName = m_arrUploadedFiles(iIndex).Title + "." + Helper.ExtractExtensionFromFileName(szShortFileName) And iFileIndex <> iIndex Then
                bFound = True
                Exit For
            End If
            iFileIndex = iFileIndex + 1
        Next

        Dim bAdded As Boolean = False
        ' An index out of range raises here, before anything is saved.
        Dim upFile As CMFUploadedFile = m_arrUploadedFiles(iIndex)

        If (bFound = False) Then
            Dim lNextFileNameIndex As Long = GetNextFileNameIndex()
            ' Save file to modules file directory.
            Dim szFileName As String = RootDirectory + "/" + CStr(lNextFileNameIndex) + ".file"
            hpf.SaveAs(szFileName)
            ' The full client name is passed on, but only its extension is used there.
            upFile.ReplaceSourceFile(szFileName, hpf.FileName)
            bAdded = True
        End If
        Return bAdded
    End Function

    Public Sub Clear()
        ' Clear all of the fields (values etc).
        Dim httpCurrentContext As HttpContext = HttpContext.Current
        If IsNothing(httpCurrentContext) Then
            Err.Raise(514, "No HTTP context available.")
        End If

        For Each oUploadedFile As CMFUploadedFile In m_arrUploadedFiles
            oUploadedFile.Delete()
        Next

        m_arrUploadedFiles.Clear()
        ' Pending removals of vault files are dropped as well.
        m_arrDeletedAssociatedFiles.Clear()

        ' Clear all of the uploaded files.

        Directory.Delete(RootDirectory, True)

        ' The old folder is gone, so the next per-session number gives a fresh one. For
        ' example, folder 0 is followed by folder 1.
        Dim lCurrentUploadSession As Long = GetNextUploadSession(httpCurrentContext.Session)
        SetRootDirectory(httpCurrentContext, lCurrentUploadSession)
        Directory.CreateDirectory(m_szRootDirectory)

    End Sub

    Public Function Delete(ByVal iIndex As Integer) As Boolean
        Dim bDeleted As Boolean = False

        ' Returns False for an index at or past Count.
        If iIndex < m_arrUploadedFiles.Count Then
            Dim oCMFUploadedFile As CMFUploadedFile = m_arrUploadedFiles(iIndex)
            If oCMFUploadedFile.AssociatedWithObjectFile = True Then
                ' FileVer is read before Delete, because Delete clears the vault file
                ' reference. The recorded version is what DeletedAssociatedFiles later
                ' reports.
                Me.m_arrDeletedAssociatedFiles.Add(oCMFUploadedFile.FileVer)
            End If
            oCMFUploadedFile.Delete()
            m_arrUploadedFiles.RemoveAt(iIndex)
            bDeleted = True
        End If
        Return bDeleted
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return m_arrUploadedFiles.Count
        End Get
    End Property

    Default Public ReadOnly Property Files(ByVal index As Integer) As CMFUploadedFile
        Get
            Return m_arrUploadedFiles(index)
        End Get
    End Property

    Public ReadOnly Property Item(ByVal index As Integer) As CMFUploadedFile
        Get
            Return Files(index)
        End Get
    End Property

    ''' <summary>
    ''' Returns the collection of fileversions that need to be deleted when the containing object is checked in.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property DeletedAssociatedFiles() As System.Collections.ObjectModel.ReadOnlyCollection(Of MFilesAPI.FileVer)
        Get
            Return m_arrDeletedAssociatedFiles.AsReadOnly
        End Get
    End Property

    Private ReadOnly Property RootDirectory() As String
        Get
            Return m_szRootDirectory
        End Get
    End Property

    Private Function GetNextFileNameIndex() As Long
        ' Returns the current value and then advances, so the first call gives 0. The counter
        ' belongs to the instance and is not reset by Clear.
        Dim lResult As Long = m_lNextFileName
        m_lNextFileName = _
            m_lNextFileName + 1
        Return lResult
    End Function

    Private Sub SetRootDirectory(ByVal context As HttpContext, ByVal lCurrentUploadSession As Long)
        ' Get the full name and concatenate the file
        m_szRootDirectory = UploadDirectory(context.Application) + "/" + context.Session.SessionID + "/" + CStr(lCurrentUploadSession)
    End Sub

#Region "Security/Session Interface"

    Public Shared Sub Initialize(ByRef app As HttpApplicationState)
        Dim szRootDirectory As String = ""

        'if we hit a session _application_start event, make sure to reset the upload dir
        'application var to a fresh temporary directory (so that we stay away from any possible
        'conflicts with other modules upload dir application var
        Dim szVersion As String = CStr(app("Version"))
        ' Dots in the "Version" value become underscores in the folder name. Any existing
        ' folder for the same version is wiped, discarding uploads left from an earlier run.
        szVersion = szVersion.Replace(".", "_")
        szRootDirectory = Path.GetTempPath & "MFUpload_" & szVersion
        If Directory.Exists(szRootDirectory) = True Then
            Directory.Delete(szRootDirectory, True)
        End If
        Directory.CreateDirectory(szRootDirectory)
        app("CMFUploadedFilesModuleUploadDirectory") = szRootDirectory
    End Sub

    Public Shared Sub SessionEnded(ByVal app As HttpApplicationState, _
        ByVal session As HttpSessionState)

        If Not (IsNothing(app)) And Not (IsNothing(session)) Then
            ' Every numbered folder the session created lies under this one, so one recursive
            ' delete removes them all.
            Dim szSessionDir As String = UploadDirectory(app) + "/" + session.SessionID
            If Directory.Exists(szSessionDir) Then
                Directory.Delete(szSessionDir, True)
            End If
        End If
    End Sub

    Private Shared Function UploadDirectory(ByVal app As HttpApplicationState) As String
        Return CStr(app("CMFUploadedFilesModuleUploadDirectory"))
    End Function

    Private Shared Function GetNextUploadSession(ByRef session As HttpSessionState) As Long
        Dim lResult As Long
        ' CLng(Nothing) is 0, so the first call in a session returns 0 and stores 1.
        lResult = CLng(session("CMFUploadedFilesModuleUploadSessions"))
        session("CMFUploadedFilesModuleUploadSessions") = lResult + 1
        Return lResult
    End Function
#End Region
End Class
