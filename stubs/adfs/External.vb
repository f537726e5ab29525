' Stand-in for the AD FS host types (Microsoft.IdentityServer.Web.Authentication.External) that an
' external authentication provider implements and is called with. They ship only with AD FS on Windows;
' this holds just the members LorviLinADFS uses. The example host in host/ drives an adapter through them.
Imports System.Net
Imports System.Security.Claims

Namespace Microsoft.IdentityServer.Web.Authentication.External

    Public Interface IAuthenticationAdapter
        ReadOnly Property Metadata As IAuthenticationAdapterMetadata
        Function IsAvailableForUser(identityClaim As Claim, context As IAuthenticationContext) As Boolean
        Sub OnAuthenticationPipelineLoad(configData As IAuthenticationMethodConfigData)
        Sub OnAuthenticationPipelineUnload()
        Function OnError(request As HttpListenerRequest, ex As ExternalAuthenticationException) As IAdapterPresentation
        Function BeginAuthentication(identityClaim As Claim, request As HttpListenerRequest, context As IAuthenticationContext) As IAdapterPresentation
        Function TryEndAuthentication(context As IAuthenticationContext, proofData As IProofData, request As HttpListenerRequest, ByRef claims() As Claim) As IAdapterPresentation
    End Interface

    Public Interface IAuthenticationAdapterMetadata
        ReadOnly Property AdminName As String
        ReadOnly Property AuthenticationMethods As String()
        ReadOnly Property AvailableLcids As Integer()
        ReadOnly Property Descriptions As Dictionary(Of Integer, String)
        ReadOnly Property FriendlyNames As Dictionary(Of Integer, String)
        ReadOnly Property IdentityClaims As String()
        ReadOnly Property RequiresIdentity As Boolean
    End Interface

    Public Interface IAdapterPresentation
        Function GetPageTitle(lcid As Integer) As String
    End Interface

    Public Interface IAdapterPresentationForm
        Inherits IAdapterPresentation
        Function GetFormHtml(lcid As Integer) As String
        Function GetFormPreRenderHtml(lcid As Integer) As String
    End Interface

    ''' <summary>What the host keeps for one sign-in between its calls.</summary>
    Public Interface IAuthenticationContext
        ReadOnly Property Data As Dictionary(Of String, Object)
    End Interface

    ''' <summary>The fields of the form the user posted.</summary>
    Public Interface IProofData
        ReadOnly Property Properties As Dictionary(Of String, Object)
    End Interface

    ''' <summary>The provider's configuration as registered with the host (LorviLinADFS reads its own seiis.ini instead).</summary>
    Public Interface IAuthenticationMethodConfigData
    End Interface

    Public Class ExternalAuthenticationException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
