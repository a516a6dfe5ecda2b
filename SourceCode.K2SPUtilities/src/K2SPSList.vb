Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Runtime.InteropServices

Namespace K2SpsList

    ''' <summary>
    ''' Client of the list web service that the SharePoint site serves at
    ''' &lt;site&gt;/_vti_bin/K2SPSList.asmx. Each call answers whether it deleted something and
    ''' gives the service's message through result.
    ''' </summary>
    <WebServiceBinding(Name:="K2SPSListSoap", [Namespace]:="http://tempuri.org/")> _
    Public Class K2SPSList
        Inherits SoapHttpClientProtocol

        <SoapDocumentMethod("http://tempuri.org/DeleteListItem")> _
        Public Function DeleteListItem(ByVal siteURL As String, ByVal listName As String, ByVal listID As Integer, <Out()> ByRef result As String) As Boolean
            Dim results() As Object = Me.Invoke("DeleteListItem", New Object() {siteURL, listName, listID})
            result = CStr(results(1))
            Return CBool(results(0))
        End Function

        <SoapDocumentMethod("http://tempuri.org/DeleteDocumentFromUrl")> _
        Public Function DeleteDocumentFromUrl(ByVal siteURL As String, ByVal fileURL As String, <Out()> ByRef result As String) As Boolean
            Dim results() As Object = Me.Invoke("DeleteDocumentFromUrl", New Object() {siteURL, fileURL})
            result = CStr(results(1))
            Return CBool(results(0))
        End Function
    End Class

End Namespace
