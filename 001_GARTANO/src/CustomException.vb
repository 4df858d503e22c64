''' <summary>
''' Exceptions for web access failures, each overriding Message to return localized text loaded
''' through LoadResourceString instead of the base HttpException text, so callers can catch
''' WebAccessException for any of the subtypes.
''' </summary>
Public Class WebAccessException
    Inherits System.Web.HttpException
    Public Sub New()
        MyBase.New()
    End Sub
End Class
Public Class AuthenticationFailedException
    Inherits WebAccessException
    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property Message() As String
        Get
            Return LoadResourceString(0, IDS_E_MFILES_AUTHENTICATION_FAILED, False)
        End Get
    End Property
End Class
''' <summary>
''' Its message is made of two resource strings, not one.
''' </summary>
Public Class ExpressEditionException
    Inherits WebAccessException
    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property Message() As String
        Get
            ' The two strings are joined with a CRLF, so the message reads as two lines.
            Dim szBuffer As String = LoadResourceString(0, 20279, False)
            szBuffer &= vbCrLf
            szBuffer &= LoadResourceString(0, 20284, False)

            Return szBuffer
        End Get
    End Property


End Class
Public Class UnknownVaultException
    Inherits WebAccessException
    Public Sub New()
        MyBase.New()
    End Sub


    Public Overrides ReadOnly Property Message() As String
        Get
            Return LoadResourceString(0, IDS_E_MFILES_UNKNOWN_VAULT, False)
        End Get
    End Property

End Class
