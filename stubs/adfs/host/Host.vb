' Example host for an AD FS external authentication provider: does the AD FS service's part and no more.
' It loads the adapter by its type name, calls OnAuthenticationPipelineLoad, then for the user named on the
' command line (the upn claim) BeginAuthentication, prints each page, and posts each form back to
' TryEndAuthentication with its fields and the passcode read from standard input (one line per passcode box).
'   MONO_IOMAP=all windir=<folder of seiis.ini> mono adfshost.exe alice@example.local
Imports System.Net
Imports System.Security.Claims
Imports System.Text.RegularExpressions
Imports Microsoft.IdentityServer.Web.Authentication.External

Module Host
    Class Config : Implements IAuthenticationMethodConfigData : End Class
    Class Context : Implements IAuthenticationContext
        Public ReadOnly Property Data As New Dictionary(Of String, Object) Implements IAuthenticationContext.Data
    End Class
    Class Proof : Implements IProofData
        Public ReadOnly Property Properties As New Dictionary(Of String, Object) Implements IProofData.Properties
    End Class

    Sub Main(args() As String)
        Dim adapter = CType(Activator.CreateInstance(Type.GetType("LorviLin.LorviLinAuthenticationAdapter, LorviLinADFS", True)), IAuthenticationAdapter)
        adapter.OnAuthenticationPipelineLoad(New Config)
        Dim context As New Context
        Dim identity As New Claim(adapter.Metadata.IdentityClaims(0), args(0))
        If Not adapter.IsAvailableForUser(identity, context) Then Return
        Dim page As IAdapterPresentation
        Try
            page = adapter.BeginAuthentication(identity, Nothing, context)
            Do While page IsNot Nothing
                Dim html = CType(page, IAdapterPresentationForm).GetFormHtml(1033)
                Console.WriteLine(page.GetPageTitle(1033) & vbLf & html)
                If Not html.Contains("<form") Then Return
                Dim proof As New Proof   ' the form as the browser posts it
                For Each m As Match In Regex.Matches(html, "<input [^>]*name=""([^""]+)""[^>]*value=""([^""]*)""")
                    proof.Properties(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
                Next
                If html.Contains("name=""passcode""") Then proof.Properties("passcode") = Console.ReadLine()
                Dim claims() As Claim = Nothing
                page = adapter.TryEndAuthentication(context, proof, Nothing, claims)
                If claims IsNot Nothing Then Array.ForEach(claims, Sub(c) Console.WriteLine("claim " & c.Type & " = " & c.Value))
            Loop
        Catch ex As Exception
            Console.WriteLine(CType(adapter.OnError(Nothing, New ExternalAuthenticationException(ex.Message)), IAdapterPresentationForm).GetFormHtml(1033))
        End Try
        adapter.OnAuthenticationPipelineUnload()
    End Sub
End Module
