Imports Microsoft.VisualBasic
Imports MFilesAPI
Imports System.Web
Imports System.IO

''' <summary>
''' Encapsulates a file that has been uploaded from the client.
''' </summary>
''' <remarks></remarks>
Public Class CMFUploadedFile
    ''' <summary>
    ''' An entry holds either a file saved on this server (m_fiFile) or an existing vault file
    ''' (m_objver, m_file). After ReplaceSourceFile, a vault-backed entry holds both.
    ''' </summary>
    Private m_fiFile As FileInfo
    Private m_szFileName As String

    ' Associate file with ObjectFile
    Private m_objver As ObjVer
    Private m_file As ObjectFile

    ''' <summary>
    ''' Prepares the data object.
    ''' </summary>
    ''' <param name="szPath">Path to the file on this machine.</param>
    ''' <param name="szFileName">Name of file as provided by client.</param>
    Public Sub New(ByRef szPath As String, ByVal szFileName As String)
        ' FileInfo does not need the file to exist. Length and OpenRead fail later if it is
        ' missing.
        m_fiFile = New FileInfo(szPath)
        m_szFileName = szFileName
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="oObjVer"></param>
    ''' <param name="oFile"></param>
    ''' <remarks></remarks>
    Public Sub New(ByRef oObjVer As ObjVer, ByRef oFile As ObjectFile)
        m_objver = oObjVer
        m_file = oFile
        m_szFileName = oFile.Title + "." + oFile.Extension
    End Sub


    Public ReadOnly Property AssociatedWithObjectFile() As Boolean
        Get
            Dim result As Boolean = True

            If IsNothing(m_objver) Or IsNothing(m_file) Then
                result = False
            End If

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Provides access to the secondary name for the file.
    ''' 
    ''' Note that the file name can be changed only by changing the source file.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FileName() As String
        Get
            Return m_szFileName
        End Get
    End Property

    ''' <summary>
    ''' Provides access to the source file on this machine.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SourcePath() As String
        Get
            Dim result As String = ""

            If Not IsNothing(m_fiFile) Then result = m_fiFile.FullName()

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Extracts the title component of the file.
    ''' 
    ''' Note that the combination of title and Extension can be quite different
    ''' from the file name.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Title() As String
        Get
            Return Helper.ExtractTitleFromFileName(Me.FileName)
        End Get
    End Property

    ''' <summary>
    ''' Extracts the extension component from this file.
    ''' 
    ''' Note that the combination of title and Extension can be quite different
    ''' from the file name.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Extension() As String
        Get
            Return Helper.ExtractExtensionFromFileName(Me.FileName)
        End Get
    End Property

    ''' <summary>
    ''' Provides the length of the file.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Length() As Long
        Get

            Dim result As Long = 0
            If Not IsNothing(m_fiFile) Then
                ' The local file takes precedence over the vault file's size. After Delete,
                ' the result is 0.
                result = m_fiFile.Length
            Else
                If Not IsNothing(m_file) Then
                    result = m_file.LogicalSize
                End If
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property OpenRead() As Stream
        Get
            ' Only local files can be read. For a vault-only entry m_fiFile is Nothing, so
            ' check HasSourceFile first. The caller owns and must close the stream.
            Return m_fiFile.OpenRead
        End Get
    End Property

    Public Sub Delete()
        If Not IsNothing(m_fiFile) Then
            ' The disk file is removed and then every field is cleared, so Deleted becomes
            ' True and FileName becomes Nothing.
            File.Delete(m_fiFile.FullName)
        End If
        m_fiFile = Nothing
        m_szFileName = Nothing

        m_objver = Nothing
        m_file = Nothing
    End Sub

    Public ReadOnly Property Deleted() As Boolean
        Get
            ' This is True only when neither a local file nor a vault file is attached.
            Return IsNothing(m_fiFile) And IsNothing(m_file)
        End Get
    End Property

    Public Sub ReplaceSourceFile(ByVal szPath As String, ByVal szFileName As String)

        Dim szExtension As String
        Dim szTitle As String

        ' The previous local copy is deleted before the new path is attached, so only one copy
        ' per entry stays on disk.
        If Not IsNothing(m_fiFile) Then
            File.Delete(m_fiFile.FullName)
            m_fiFile = Nothing
        End If

        m_fiFile = New FileInfo(szPath)

        ' Set new filename
        szExtension = Helper.ExtractExtensionFromFileName(szFileName) ' New extension
        ' The title is read from the current name before it is overwritten, so only the
        ' extension comes from the new upload. For example, "Report.doc" replaced by
        ' "draft.pdf" becomes "Report.pdf".
        szTitle = Me.Title
        If String.IsNullOrEmpty(szExtension) Then
            ' Use old extension: an upload without one keeps the whole old name
            m_szFileName = Me.FileName
        Else
            m_szFileName = szTitle + "." + szExtension
        End If
    End Sub

    Public Function HasSourceFile() As Boolean

        Dim result As Boolean = False

        If Not IsNothing(m_fiFile) Then
            result = True
        End If

        Return result
    End Function

    Public ReadOnly Property FileVer() As FileVer
        Get
            ' This raises for an upload not linked to a vault file. Check
            ' AssociatedWithObjectFile first.
            Return m_file.FileVer
        End Get
    End Property

    Public ReadOnly Property LastModified() As String
        Get
            Dim datLastWrite As New Date
            If Not IsNothing(m_fiFile) Then
                ' The local write time wins over the vault change time. Both are UTC and are
                ' converted to server local time, then formatted by CStr in the current
                ' culture.
                datLastWrite = m_fiFile.LastWriteTimeUtc
            Else
                If Not IsNothing(m_file) Then
                    datLastWrite = m_file.ChangeTimeUtc
                End If
            End If

            Dim result As String = ""
            ' Without either file the date keeps its empty value and the result stays empty.
            If datLastWrite <> New Date Then
                datLastWrite = datLastWrite.ToLocalTime
                result = CStr(datLastWrite)
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property FileNameChanged() As Boolean

        Get
            Dim bFileNameChanged As Boolean = False
            ' This compares the vault file's title and extension with those derived from the
            ' current FileName. For a plain upload, m_file is Nothing and the result is False.
            If Not IsNothing(m_file) And Not IsNothing(m_file) Then

                If m_file.Extension <> Me.Extension Then
                    bFileNameChanged = True
                End If

                If m_file.Title <> Me.Title Then
                    bFileNameChanged = True
                End If

            End If

            Return bFileNameChanged
        End Get

    End Property

End Class
