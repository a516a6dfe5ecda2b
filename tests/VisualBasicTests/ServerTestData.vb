Imports System.IO
Imports SourceCode.K2Mng
Imports Xunit

' The stand-in server's state is named by one process-wide variable (WORKFLOW_SERVER_DATA), read
' when a client connects, so the tests of this assembly run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Writes a small state file for the stand-in workflow server and logs on to it.
Public Module ServerTestData
    Public Const ServerName As String = "localhost"
    Public Const ServerPort As Integer = 5252
    Public Const UserName As String = "DEMO\Administrator"

    ' Writes Fragment (the elements inside the root) under a unique temp path, with the root's
    ' attributes from the arguments, and points WORKFLOW_SERVER_DATA at it. Returns the path.
    Public Function WriteData(ByVal Fragment As String, Optional ByVal Admin As Boolean = True, Optional ByVal ClientVersion As Integer = 4, Optional ByVal User As String = UserName) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "wfserver-" & Guid.NewGuid().ToString("N") & ".xml")
        Dim root As New XElement("WorkflowServer", New XAttribute("Name", ServerName), New XAttribute("Port", ServerPort), _
            New XAttribute("User", User), New XAttribute("Admin", If(Admin, "true", "false")), New XAttribute("ClientVersion", ClientVersion))
        root.Add(XElement.Parse("<x>" & Fragment & "</x>").Nodes())
        root.Save(path)
        Environment.SetEnvironmentVariable("WORKFLOW_SERVER_DATA", path)
        Return path
    End Function

    ' WriteData, then a K2Manager logged on to that state.
    Public Function LogOn(ByVal Fragment As String, Optional ByVal Admin As Boolean = True, Optional ByVal ClientVersion As Integer = 4, Optional ByVal User As String = UserName) As K2Manager
        WriteData(Fragment, Admin, ClientVersion, User)
        Dim manager As New K2Manager
        manager.Login(ServerName, ServerPort)
        Return manager
    End Function
End Module
