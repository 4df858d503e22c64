' Wraps an M-Files object class that is built from a lookup typed value, from an ObjectClass
' already fetched, or as an empty placeholder. The lookup constructor reads the ID, name and
' deleted flag from the value's first row. It asks the vault for the full class only when that
' class is neither hidden nor deleted. The class-backed properties therefore work only when Valid
' is True.
Imports Microsoft.VisualBasic

Public Class CMFClass

    ''' <summary>
    ''' Stays Nothing for hidden, deleted, null and placeholder classes, and Valid reports exactly
    ''' this.
    ''' </summary>
    Private m_oClass As MFilesAPI.ObjectClass = Nothing

    Private m_iID As Integer = -1

    Private m_bHidden As Boolean = False
    Private m_bDeleted As Boolean = False

    Private m_szName As String = ""

    ''' <summary>
    ''' Reads columns 0, 1 and 3 of the lookup's first row as ID, name and deleted flag. A null or
    ''' empty lookup keeps the defaults: ID -1, not hidden, not deleted and no class.
    ''' </summary>
    Public Sub New(ByRef tvClass As MFilesAPI.TypedValue, ByRef oVault As MFilesAPI.Vault)

        If Not tvClass.IsNULL And Not IsNothing(tvClass.Value) Then
            m_iID = tvClass.Value(0, 0)
            m_szName = tvClass.Value(0, 1)
            m_bDeleted = tvClass.Value(0, 3)
            ' An empty name is how this code recognises a class the user may not see, and such a
            ' class is never fetched.
            If tvClass.Value(0, 1) = "" Then
                m_bHidden = True
            End If
            If m_bHidden = False And m_bDeleted = False Then
                m_oClass = oVault.ClassOperations.GetObjectClass(m_iID)
            End If
        End If
    End Sub

    Public Sub New(ByRef oClass As MFilesAPI.ObjectClass)
        m_iID = oClass.ID
        m_bDeleted = False
        m_bHidden = False
        m_oClass = oClass
        m_szName = oClass.Name
    End Sub

    ''' <summary>
    ''' Builds a placeholder that callers can recognise by ID -1, both flags True and Valid False.
    ''' </summary>
    Public Sub New()
        m_iID = -1
        m_bDeleted = True
        m_bHidden = True
        m_szName = ""
        m_oClass = Nothing
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return m_szName
        End Get
    End Property

    Public ReadOnly Property Hidden() As Boolean
        Get
            Return m_bHidden
        End Get
    End Property

    Public ReadOnly Property Deleted() As Boolean
        Get
            Return m_bDeleted
        End Get
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return m_iID
        End Get
    End Property

    Public ReadOnly Property Valid() As Boolean
        Get
            Dim bIsValid As Boolean = True

            If IsNothing(m_oClass) Then bIsValid = False

            Return bIsValid
        End Get
    End Property

    ''' <summary>
    ''' These four properties use the wrapped class without a check, so they throw when Valid is
    ''' False.
    ''' </summary>
    Public ReadOnly Property NamePropertyDef() As Integer
        Get
            Return m_oClass.NamePropertyDef
        End Get
    End Property

    Public ReadOnly Property AssociatedPropertyDefs() As MFilesAPI.AssociatedPropertyDefs
        Get
            Return m_oClass.AssociatedPropertyDefs
        End Get
    End Property

    Public ReadOnly Property ACLForObjects() As MFilesAPI.AccessControlList
        Get
            Return m_oClass.ACLForObjects
        End Get
    End Property

    Public ReadOnly Property Workflow() As Integer
        Get
            Return m_oClass.Workflow
        End Get
    End Property

End Class
