' Builds the attachment field of a form with two documents of the sub-site Demo of the SharePoint
' site at the URL given on the command line, moves the second one to another folder, prints the
' field, and deletes the first document from the site through the site's list web service.
' The stand-in site is stubs/SharePoint/site, served by serve.sh.
Imports System.Xml
Imports SourceCode.K2SPUtilities

Module Program
    Function Main(ByVal Args() As String) As Integer
        If Args.Length = 0 Then
            Console.Error.WriteLine("Usage: K2SPUtilitiesExample <site URL>")
            Return 2
        End If
        Try
            Dim server As String = Args(0)
            Dim utilities As New SPSUtilities
            Dim field As String = utilities.AddAttachmentField("", server, "Demo", "Documents", "Report.txt")
            field = utilities.AddAttachmentField(field, server, "Demo", "Documents", "Budget.txt")
            field = utilities.UpdateAttachmentField(field, 2, server, "Demo", "Documents/2024", "Budget plan.txt")
            Console.WriteLine(XDocument.Parse(field).ToString())

            Dim fieldXml As New XmlDocument
            fieldXml.LoadXml(field)
            Dim document As String = fieldXml.SelectSingleNode("spsdocuments/documents/document[@id='1']/filefullurl").InnerText
            utilities.DeleteTempIPSPFile(server, server & "/Demo", document, 1, 0)
            Console.WriteLine("Deleted {0} from the site.", document)
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module
