Imports Microsoft.Win32

Public Class VaultSettings
  ''' <summary>
  ''' Sentinel GUID given by the public constructor to the settings object that holds site-wide
  ''' defaults rather than one vault's settings.
  ''' </summary>
  Public Const DEFAULT_VAULT_SETTINGS As String = "DEFAULT_GUID"
  Private m_szGUID As String
  Private m_bShowViewIDs As Boolean = False
  ''' <summary>
  ''' View settings keyed by view ID. The public constructor seeds an entry under
  ''' ViewSettings.DEFAULT_VIEW_SETTINGS (-1), which LoadDefaultSettingsFromRegistry,
  ''' ReadViewSettings and GetViewSettings all index directly.
  ''' </summary>
  Private m_dicViewSettings As IDictionary(Of Integer, ViewSettings) = New Generic.Dictionary(Of Integer, ViewSettings)
  Public Sub New()
    m_szGUID = DEFAULT_VAULT_SETTINGS
    Dim vs As ViewSettings = New ViewSettings
    m_dicViewSettings.Add(vs.ViewID, vs)
  End Sub
  ''' <summary>
  ''' Reached only through Clone, which fills the dictionary itself. Braces are stripped and the
  ''' text is lowercased, so "{AB-1}" becomes "ab-1" and GUIDs compare in one form.
  ''' </summary>
  Private Sub New(ByVal szGUID As String)
    m_szGUID = szGUID.Replace("{", "").Replace("}", "").ToLowerInvariant
  End Sub
  Public ReadOnly Property GUID() As String
    Get
      Return m_szGUID
    End Get
  End Property
  ''' <summary>
  ''' Throws KeyNotFoundException for an ID with no entry, whereas GetViewSettings falls back to the
  ''' default entry.
  ''' </summary>
  Public ReadOnly Property ViewSettings(ByVal iViewID As Integer) As ViewSettings
    Get
      Return m_dicViewSettings(iViewID)
    End Get
  End Property
  ''' <summary>
  ''' Stores a clone and replaces any entry with the same view ID, so later changes to the caller's
  ''' object do not reach the stored copy.
  ''' </summary>
  Public WriteOnly Property ViewSettings() As ViewSettings
    Set(ByVal value As ViewSettings)
      Dim vs As ViewSettings
      vs = value.Clone

      If (m_dicViewSettings.ContainsKey(vs.ViewID)) Then
        m_dicViewSettings.Remove(vs.ViewID)
      End If

      m_dicViewSettings.Add(vs.ViewID, vs)
    End Set
  End Property
  Public ReadOnly Property ShowViewIDs() As Boolean
    Get
      Return m_bShowViewIDs
    End Get
  End Property
  ''' <summary>
  ''' Reads default view values straight from the site root key, not from a Views subkey.
  ''' ShowViewIDs turns on only for the string "1"; any other value leaves the flag as it was, so
  ''' this never turns it off.
  ''' </summary>
  Public Sub LoadDefaultSettingsFromRegistry(ByVal regSiteRoot As Microsoft.Win32.RegistryKey)
    Dim vs As ViewSettings = m_dicViewSettings(GARTANO.ViewSettings.DEFAULT_VIEW_SETTINGS)
    ReadViewSettingsFromKey(vs, regSiteRoot)

    If (CStr(regSiteRoot.GetValue("ShowViewIDs")) = "1") Then
      m_bShowViewIDs = True
    End If
  End Sub
  ''' <summary>
  ''' A Nothing key is ignored. Per-view values come from the Views subkey, which is closed after
  ''' reading, and the same "1"-only rule applies to ShowViewIDs.
  ''' </summary>
  Public Sub LoadFromRegistry(ByVal regVaultRoot As Microsoft.Win32.RegistryKey)
    If (Not (IsNothing(regVaultRoot))) Then
      Dim regViewsRoot As RegistryKey = regVaultRoot.OpenSubKey("Views")

      If (Not (IsNothing(regViewsRoot))) Then
        ReadViewSettings(regViewsRoot)
        regViewsRoot.Close()
      End If

      If (CStr(regVaultRoot.GetValue("ShowViewIDs")) = "1") Then
        m_bShowViewIDs = True
      End If
    End If
  End Sub
  ''' <summary>
  ''' Falls back to the default entry. For example, with entries for -1 and 12, asking for 7 returns
  ''' the -1 settings.
  ''' </summary>
  Public Function GetViewSettings(ByVal iView As Integer) As ViewSettings
    If (m_dicViewSettings.ContainsKey(iView)) Then
      Return m_dicViewSettings(iView)
    End If

    Return m_dicViewSettings(GARTANO.ViewSettings.DEFAULT_VIEW_SETTINGS)
  End Function
  ''' <summary>
  ''' Deep copy under a new, normalized GUID. Each ViewSettings is cloned, so the copy's column
  ''' lists are separate list objects.
  ''' </summary>
  Public Function Clone(ByVal szGUID As String) As VaultSettings
    Dim vaultsettingsCopy As VaultSettings = New VaultSettings(szGUID)
    vaultsettingsCopy.m_bShowViewIDs = m_bShowViewIDs

    For Each kvpViewSetting As KeyValuePair(Of Integer, ViewSettings) In m_dicViewSettings
      Dim viewsettingsCopy As ViewSettings = kvpViewSetting.Value.Clone
      vaultsettingsCopy.m_dicViewSettings.Add(viewsettingsCopy.ViewID, viewsettingsCopy)
    Next

    Return vaultsettingsCopy
  End Function

  Private Sub ReadViewSettings(ByVal viewsRoot As Microsoft.Win32.RegistryKey)
    ' The subkey "Default" updates the existing default entry. Other names are parsed as numeric
    ' IDs first and otherwise resolved through Helper.GetViewID, and a PSEUDO_VIEW_NULL result is
    ' skipped. Dictionary.Add throws if an ID repeats, for example a subkey "12" and a name that
    ' also resolves to 12.
    For Each sViewName As String In viewsRoot.GetSubKeyNames
      Dim viewKey As RegistryKey = viewsRoot.OpenSubKey(sViewName, False)

      If (sViewName = "Default") Then
        Dim viewsettings As ViewSettings = m_dicViewSettings(GARTANO.ViewSettings.DEFAULT_VIEW_SETTINGS)
        ReadViewSettingsFromKey(viewsettings, viewKey)
      Else
        Dim iViewID As Int32 = -1
        Try
          iViewID = Int32.Parse(sViewName)
        Catch ex As FormatException
          iViewID = GARTANO.Helper.GetViewID(sViewName)
        End Try
        If (iViewID <> PSEUDO_VIEW_NULL) Then
          Dim viewsettings As ViewSettings = New ViewSettings(iViewID)
          ReadViewSettingsFromKey(viewsettings, viewKey)
          m_dicViewSettings.Add(viewsettings.ViewID, viewsettings)
        End If
      End If
      viewKey.Close()
    Next
  End Sub
  Private Shared Sub ReadViewSettingsFromKey(ByVal viewsettings As ViewSettings, ByVal regViewKey As Microsoft.Win32.RegistryKey)
    ' The column list is replaced only when the value exists, so a missing VisibleColumns value
    ' keeps the current list.
    Dim listvisiblecolumns As List(Of Int64) = GetVisibleColumnsFromKey(regViewKey)

    If (Not (IsNothing(listvisiblecolumns))) Then
      viewsettings.AdditionalVisibleColumns = listvisiblecolumns
    End If

    ' A missing or empty value keeps the current setting. "0" turns it off and any other text,
    ' such as "no", turns it on; ShowObjectSize below follows the same rule.
    Dim szShowStates As String = CStr(regViewKey.GetValue("ShowObjectState"))
    If (String.IsNullOrEmpty(szShowStates)) Then

      'default do nothing..

    Else

      If (szShowStates = "0") Then
        viewsettings.ShowObjectState = False
      Else
        viewsettings.ShowObjectState = True
      End If

    End If

    Dim szShowSize As String = CStr(regViewKey.GetValue("ShowObjectSize"))
    If (String.IsNullOrEmpty(szShowSize)) Then

      'default do nothing..

    Else

      If (szShowSize = "0") Then
        viewsettings.ShowObjectSize = False
      Else
        viewsettings.ShowObjectSize = True
      End If

    End If
  End Sub
  Private Shared Function GetVisibleColumnsFromKey(ByVal viewKey As Microsoft.Win32.RegistryKey) As List(Of Int64)
    Dim szVisibleColumns As String = CStr(viewKey.GetValue("VisibleColumns"))
    Dim listVisibleColumns As List(Of Int64) = ParseNumbersFromTextToList(szVisibleColumns, ",")
    Return listVisibleColumns
  End Function
  ''' <summary>
  ''' Nothing yields Nothing, so a missing value can be told apart from an empty one. Unparsable
  ''' pieces are dropped, so "5,x,7" gives [5,7]. An empty string yields an empty list, which clears
  ''' the view's columns.
  ''' </summary>
  Private Shared Function ParseNumbersFromTextToList(ByVal szText As String, ByVal chSeparator As Char) As List(Of Int64)
    If (IsNothing(szText)) Then
      Return Nothing
    End If

    Dim text() As String = szText.Split(chSeparator)
    Dim list As List(Of Int64) = New List(Of Int64)

    For Each number As String In text
      Try
        list.Add(CLng(number))
      Catch ex As Exception
      End Try
    Next

    Return list
  End Function
  ''' <summary>
  ''' Builds a set of the vault's property definition IDs, then removes from every view's column
  ''' list any ID not in the set. The lists are edited in place, because the
  ''' AdditionalVisibleColumns getter returns the stored list.
  ''' </summary>
  Public Sub CropNonExistantVisibleColumnsFromViewSettings(ByVal oVault As MFilesAPI.Vault)
    Dim pdefs As MFilesAPI.PropertyDefs = oVault.PropertyDefOperations.GetPropertyDefs
    Dim setPropDefIDs As Hashtable = New Hashtable
    For i As Integer = 1 To pdefs.Count
      Dim nPropDefID As Int64 = pdefs(i).ID
      setPropDefIDs.Add(nPropDefID, nPropDefID)
    Next

    For Each kvpViewSetting As KeyValuePair(Of Integer, ViewSettings) In m_dicViewSettings
      Dim listVisibleColumns As List(Of Int64) = kvpViewSetting.Value.AdditionalVisibleColumns
      CropNonExistantVisibleColumnsFromList(listVisibleColumns, setPropDefIDs)
    Next
  End Sub
  Private Sub CropNonExistantVisibleColumnsFromList(ByVal listVisibleColumns As List(Of Int64), ByVal setPropDefIDs As Hashtable)
    Dim i As Int32 = 0
    ' The index advances only when an item is kept, because RemoveAt shifts the next item into
    ' position i. For example, with [3,99,4] and 99 unknown, 3 is kept, 99 is removed leaving
    ' [3,4], and i stays 1 to check 4.
    While (i < listVisibleColumns.Count)
      Dim nPropDefID As Int64 = listVisibleColumns(i)
      If (Not (setPropDefIDs.Contains(nPropDefID))) Then
        listVisibleColumns.RemoveAt(i)
      Else
        i += 1
      End If
    End While
  End Sub
End Class
