''' <summary>Sign-in through the pages, as a user does it (login.aspx, then selectvault.aspx).</summary>
Partial Public Class WebSession
    ''' <summary>Signs in as a vault user; without vaultGuid the first vault offered is chosen. Returns the last page (webaccess.aspx on success).</summary>
    Public Function SignIn(user As String, password As String, Optional vaultGuid As String = Nothing) As Page
        Return SignInAs(user, password, Nothing, vaultGuid)
    End Function

    ''' <summary>Signs in as a Windows user with a domain (ticks the box, which posts back and shows the domain field).</summary>
    Public Function SignInWindowsUser(user As String, password As String, domain As String, Optional vaultGuid As String = Nothing) As Page
        Return SignInAs(user, password, domain, vaultGuid)
    End Function

    Private Function SignInAs(user As String, password As String, domain As String, vaultGuid As String) As Page
        Dim p As Page = GetPage("login.aspx" & If(vaultGuid Is Nothing, "", "?vault=" & vaultGuid))
        Dim fields As New Dictionary(Of String, String) From {{"txtUserName", user}, {"txtPassword", password}, {"btnLogIn", "Log in"}}
        If domain IsNot Nothing Then
            p = PostBack(p, New Dictionary(Of String, String) From {{"chkWindowsUser", "on"}, {"__EVENTTARGET", "chkWindowsUser"}})
            fields("txtDomain") = domain
        End If
        p = PostBack(p, fields)
        If p.Url.AbsolutePath.EndsWith("/selectvault.aspx") Then p = PostBack(p, New Dictionary(Of String, String) From {{"btnLogIn", "Log in"}})
        Return p
    End Function
End Class
