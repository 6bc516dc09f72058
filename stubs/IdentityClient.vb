' Plain stand-in for the Microsoft.Identity.Client sign-in service used by src/Correo/CorreoOAuth2.vb;
' its servers can't be reached from here. Each token acquisition hands out a new token string.
Namespace Microsoft.Identity.Client
    Public Enum AzureCloudInstance
        AzurePublic
    End Enum

    Public Class AuthenticationResult
        Public Property AccessToken As String
    End Class

    Public Class MsalServiceException
        Inherits Exception

        Public Sub New(Mensaje As String)
            MyBase.New(Mensaje)
        End Sub
    End Class

    Public Class AcquireTokenBuilder
        Public Function ExecuteAsync() As Task(Of AuthenticationResult)
            ' This contacts no server, so it never fails. MSAL requests the token from the
            ' identity platform and can throw MsalServiceException.
            Return Task.FromResult(New AuthenticationResult With {.AccessToken = Guid.NewGuid().ToString("N")})
        End Function
    End Class

    Public Class ClientApplication
        Public Function AcquireTokenForClient(scopes As IEnumerable(Of String)) As AcquireTokenBuilder
            Return New AcquireTokenBuilder
        End Function

        Public Function AcquireTokenInteractive(scopes As IEnumerable(Of String)) As AcquireTokenBuilder
            Return New AcquireTokenBuilder
        End Function
    End Class

    Public Class ConfidentialClientApplicationBuilder
        Public Shared Function Create(clientId As String) As ConfidentialClientApplicationBuilder
            Return New ConfidentialClientApplicationBuilder
        End Function

        Public Function WithAuthority(instancia As AzureCloudInstance, tenant As String, validar As Boolean) As ConfidentialClientApplicationBuilder
            Return Me
        End Function

        ''' <summary>
        ''' The secret is ignored here, while MSAL's builder keeps it for the token request.
        ''' </summary>
        Public Function WithClientSecret(secreto As String) As ConfidentialClientApplicationBuilder
            Return Me
        End Function

        Public Function Build() As ClientApplication
            Return New ClientApplication
        End Function
    End Class

    Public Class PublicClientApplicationBuilder
        Public Shared Function Create(clientId As String) As PublicClientApplicationBuilder
            Return New PublicClientApplicationBuilder
        End Function

        Public Function WithAuthority(instancia As AzureCloudInstance, tenant As String, validar As Boolean) As PublicClientApplicationBuilder
            Return Me
        End Function

        Public Function Build() As ClientApplication
            Return New ClientApplication
        End Function
    End Class
End Namespace
