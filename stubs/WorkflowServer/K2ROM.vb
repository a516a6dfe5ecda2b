' Stand-in for SourceCode.K2ROM, the workflow server's runtime client: Connection opens the server
' that the data file names (the same in-process state as WorkflowServer.ServerHost) and gives the
' view flow of a process instance, in the process-flow XML that the view-flow page loads; the state
' counts the connections opened and not yet closed (ServerHost.OpenConnections).
Imports System.Security
Imports WorkflowServer

Namespace SourceCode.K2ROM

    Public Class Connection
        Private m_Host As ServerHost

        Public Sub Open(ByVal Server As String)
            Open(Server, "")
        End Sub

        Public Sub Open(ByVal Server As String, ByVal ConnectionString As String)
            Dim host As ServerHost = ServerHost.Load()
            If Not String.Equals(host.Name, Server, StringComparison.OrdinalIgnoreCase) Then
                Throw New Exception("Could not connect to the server '" & Server & "'.")
            End If
            m_Host = host
            Threading.Interlocked.Increment(host.OpenConnections)
        End Sub

        Public Sub Close()
            If m_Host Is Nothing Then Return
            Threading.Interlocked.Decrement(m_Host.OpenConnections)
            m_Host = Nothing
        End Sub

        ' One step per activity of the instance, each with one user target and member (the originator)
        ' in the activity's status; the reader works out how far the instance has come.
        Public Function ViewProcessInstance(ByVal ProcInstID As Long) As String
            If m_Host Is Nothing Then Throw New Exception("The connection is not open.")
            SyncLock m_Host
                Dim instance As XmlElement = m_Host.ExistingItem("Instances/Instance", ProcInstID, "process instance")
                Dim name As String = If(instance.GetAttribute("Folio").Length > 0, instance.GetAttribute("Folio"), "Process instance " & ProcInstID)
                Dim activities As XmlNodeList = instance.SelectNodes("Activity")
                Dim xml As New Text.StringBuilder("<processflow><settings>")
                xml.Append("<name>" & SecurityElement.Escape(name) & "</name>")
                xml.Append("<completed>" & If(activities.Count = 0, "0", "calculate") & "</completed>")
                xml.Append("<escalated>0</escalated><escalatedtimestamp></escalatedtimestamp></settings><steps>")
                Dim number As Integer = 0
                For Each activity As XmlElement In activities
                    number += 1
                    Dim status As String = ViewStatus(activity)
                    Dim changed As String = If(activity.GetAttribute("FinishDate").Length > 0, Stamp(activity, "FinishDate"), Stamp(activity, "StartDate"))
                    Dim user As String = instance.GetAttribute("Originator")
                    Dim action As String = If(status = "Finished", "Completed", "None")
                    Dim dates As String = " statuschanged=""" & changed & """ actionchanged=""" & changed & """ escalated=""0"" escalatedtimestamp="""""
                    xml.Append("<step name=""" & SecurityElement.Escape(activity.GetAttribute("Name")) & """ description="""" number=""" & number & """ escalated=""0"" escalatedtimestamp=""""><targets>")
                    xml.Append("<target name=""" & SecurityElement.Escape(user) & """ type=""User"" description="""" status=""" & status & """ action=""" & action & """" & dates & "><members>")
                    xml.Append("<member name=""" & SecurityElement.Escape(user) & """ status=""" & status & """ action=""" & action & """ comments="""" description=""""" & dates & " commentschanged=""""/>")
                    xml.Append("</members></target></targets></step>")
                Next
                xml.Append("</steps></processflow>")
                Return xml.ToString()
            End SyncLock
        End Function

        ' The view-flow status of an activity of the state (Active, Completed or Expired).
        Private Shared Function ViewStatus(ByVal Activity As XmlElement) As String
            Select Case Activity.GetAttribute("Status")
                Case "Completed" : Return "Finished"
                Case "Active" : Return "Current"
                Case "Expired" : Return "Expired"
                Case Else : Return "Pending"
            End Select
        End Function

        ' A date of the state in a form that the reader parses in any culture.
        Private Shared Function Stamp(ByVal Activity As XmlElement, ByVal Name As String) As String
            Return If(Activity.GetAttribute(Name).Length = 0, "", ServerHost.DateOf(Activity, Name).ToString("s"))
        End Function
    End Class

    ' The server item that the runtime client hands out; the callers only declare it.
    Public Class ServerItem
    End Class

End Namespace
