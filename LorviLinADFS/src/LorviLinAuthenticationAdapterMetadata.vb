''' <summary>
''' Describes an external authentication adapter to AD FS through the platform's
''' IAuthenticationAdapterMetadata interface: its admin name, a one-time-password method, one
''' supported locale with matching text, and the UPN identity claim it needs. Each getter builds a
''' new array or dictionary on every read, so callers can't change shared state.
''' </summary>
Public Class LorviLinAuthenticationAdapterMetadata
    Implements Microsoft.IdentityServer.Web.Authentication.External.IAuthenticationAdapterMetadata
    ''' Metadata Properties '''
    Public ReadOnly Property AdminName As String _
    Implements Microsoft.IdentityServer.Web.Authentication.External.IAuthenticationAdapterMetadata.AdminName
        Get
            Return "LorviLin"
        End Get
    End Property

    Public ReadOnly Property AuthenticationMethods As String() _
    Implements Microsoft.IdentityServer.Web.Authentication.External.IAuthenticationAdapterMetadata.AuthenticationMethods
        Get
            ' Declaring only the OTP method URI makes AD FS treat this adapter as
            ' one-time-password authentication.
            Return New String() {"http://schemas.microsoft.com/ws/2012/12/authmethod/otp"}
        End Get
    End Property

    Public ReadOnly Property AvailableLcids As Integer() _
    Implements Microsoft.IdentityServer.Web.Authentication.External.IAuthenticationAdapterMetadata.AvailableLcids
        Get
            ' 1033 is the Windows locale ID for US English and is the only locale offered.
            Return New Integer() {1033}
        End Get
    End Property

    Public ReadOnly Property Descriptions As Dictionary(Of Integer, String) _
    Implements Microsoft.IdentityServer.Web.Authentication.External.IAuthenticationAdapterMetadata.Descriptions
        Get
            ' Keys here must match AvailableLcids, or that locale has no description.
            Return New Dictionary(Of Integer, String)() From {
                {1033, "LorviLin Tokenless Two Factor Authentication"}
            }
        End Get
    End Property

    Public ReadOnly Property FriendlyNames As Dictionary(Of Integer, String) _
    Implements Microsoft.IdentityServer.Web.Authentication.External.IAuthenticationAdapterMetadata.FriendlyNames
        Get
            Return New Dictionary(Of Integer, String)() From {
                {1033, "LorviLin"}
            }
        End Get
    End Property

    Public ReadOnly Property IdentityClaims As String() _
    Implements Microsoft.IdentityServer.Web.Authentication.External.IAuthenticationAdapterMetadata.IdentityClaims
        Get
            ' The UPN claim is the only identity input the adapter asks AD FS for.
            Return New String() {"http://schemas.xmlsoap.org/ws/2005/05/identity/claims/upn"}

        End Get
    End Property

    Public ReadOnly Property RequiresIdentity As Boolean _
    Implements Microsoft.IdentityServer.Web.Authentication.External.IAuthenticationAdapterMetadata.RequiresIdentity
        Get
            ' True means AD FS must already know the user and pass the UPN.
            Return True
        End Get
    End Property
End Class
