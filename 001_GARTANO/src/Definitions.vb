' Declares negative pseudo view type codes that extend the Core API view types, most of them
' paired with a string name. The integers -1 to -9 each have a matching VIEW_ string declared
' right after them, while PSEUDO_VIEW_NULL stands apart at -314 with no string. Option Strict and
' Option Explicit are on, so code in this module needs explicit conversions and declared
' variables.
Option Strict On
Option Explicit On

''' -----------------------------------------------------------------------------
''' Global declarations for the M-Files Web client
''' -----------------------------------------------------------------------------
Module Definitions

#Region "View Type Definitions"

    '------------------------------------------------------------------------------------------
    ' Viewtype constants.  These extend the constants available in the Core API and are used
    ' in parallel with the core API values when defining views.
    '------------------------------------------------------------------------------------------
    Public Const PSEUDO_VIEW_COLLECTION_MEMBERS As Integer = -1
    ''' <summary>
    ''' Each VIEW_ string is the name for the PSEUDO_VIEW_ integer just above it, so adding a pseudo
    ''' view means adding both and choosing a negative code that no other constant uses.
    ''' </summary>
    Public Const VIEW_COLLECTION_MEMBERS As String = "CollectionMembers"
    '------------------------------------------------------------------------------------------
    Public Const PSEUDO_VIEW_PROPERTY_FOLDER As Integer = -2
    Public Const VIEW_PROPERTY_FOLDER As String = "PropertyFolder"
    '------------------------------------------------------------------------------------------
    Public Const PSEUDO_VIEW_QUICK_SEARCH As Integer = -3
    Public Const VIEW_QUICK_SEARCH As String = "QuickSearch"
    '------------------------------------------------------------------------------------------
    Public Const PSEUDO_VIEW_RELATIONSHIPS As Integer = -4
    Public Const VIEW_RELATIONSHIPS As String = "Relationships"
    '------------------------------------------------------------------------------------------
    Public Const PSEUDO_VIEW_SEARCH_STRING As Integer = -5
    Public Const VIEW_SEARCH_STRING As String = "SearchString"
    '------------------------------------------------------------------------------------------
    Public Const PSEUDO_VIEW_SHOW_HISTORY As Integer = -6
    Public Const VIEW_SHOW_HISTORY As String = "ShowHistory"
    '------------------------------------------------------------------------------------------
    Public Const PSEUDO_VIEW_MFD_DOCUMENT_FILES As Integer = -7
    ''' <summary>
    ''' Unlike the other names, this string is not the constant's suffix written out.
    ''' </summary>
    Public Const VIEW_MFD_DOCUMENT_FILES As String = "MFD"
    '------------------------------------------------------------------------------------------
    Public Const PSEUDO_VIEW_SUBOBJECTS As Integer = -8
    Public Const VIEW_SUBOBJECTS As String = "SubObjects"
    '------------------------------------------------------------------------------------------
    Public Const PSEUDO_VIEW_TRADITIONAL_FOLDER As Integer = -9
    ''' <summary>
    ''' This is the last of the consecutive codes; the next one, the null code, jumps to -314.
    ''' </summary>
    Public Const VIEW_TRADITIONAL_FOLDER As String = "TraditionalFolder"
    '------------------------------------------------------------------------------------------
    Public Const PSEUDO_VIEW_NULL As Integer = -314
#End Region

End Module
