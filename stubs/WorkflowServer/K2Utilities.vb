' Stand-in for SourceCode.K2Utilities, the workflow server maker's utility library: GeneralMod gives
' the credentials that a caller hands to a web service of the SharePoint site.
Imports System.Net

Namespace SourceCode.K2Utilities

    Public Module GeneralMod
        ' A cache holding the default network credentials (those of the running user) for that URL.
        ' Mono takes no default-credential object into a cache, so its values go in as they are.
        Public Function GetCredentials(ByVal URL As String) As CredentialCache
            Dim cache As New CredentialCache
            Dim user As NetworkCredential = CredentialCache.DefaultNetworkCredentials
            cache.Add(New Uri(URL), "NTLM", New NetworkCredential(user.UserName, user.Password, user.Domain))
            Return cache
        End Function
    End Module

End Namespace
