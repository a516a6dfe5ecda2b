' Logs on to the workflow server named on the command line (port 5252 unless a second argument
' names one) and prints its settings. The stand-in server reads its state from the file that
' WORKFLOW_SERVER_DATA names, e.g. stubs/WorkflowServer/WorkflowServer.xml.
Imports SourceCode.K2Mng

''' <summary>
''' Drives K2Manager end to end from the command line. It logs on, then loads and prints the
''' server's settings, licence and info. It then lists the known servers, the error profiles with
''' the error log of the first one, and the process sets with the instances of the first one. All
''' calls go through one manager whose Server field holds the log-on, so Login has to come first.
''' Exit code 2 means no arguments, 1 means an exception whose message went to standard error, and 0
''' means success.
''' </summary>
Module Program
    Function Main(ByVal Args() As String) As Integer
        If Args.Length = 0 Then
            Console.Error.WriteLine("Usage: K2MngExample <server> [port]")
            Return 2
        End If
        Try
            Dim manager As New K2Manager
            ' A non-numeric port argument makes CInt throw, and the Catch below turns that into
            ' exit code 1.
            manager.Login(Args(0), If(Args.Length > 1, CInt(Args(1)), 5252))
            ' server is the same object the manager holds, so the loads and reads below act on the
            ' connection Login just opened.
            Dim server As Server = manager.Server
            server.LoadServerSettings()
            server.LoadServerInfo()
            Console.WriteLine("Server {0}:{1} (id {2}), logged on as {3}, administrator: {4}", server.Name, server.Port, server.ServerID, server.LoggedOnUser, server.AdminRights)
            Console.WriteLine("Database: {0} on {1} (Windows authentication: {2})", server.DBName, server.DBServer, server.DBUseWinAuth)
            Console.WriteLine("Log database: {0} on {1} (Windows authentication: {2})", server.LogDBName, server.LogDBServer, server.LogDBUseWinAuth)
            Console.WriteLine("User manager: {0}, anonymous: {1}, worklist for managed users: {2}", server.UMName, server.AllowAnonymous, server.ManagedUsersEnableForWorklist)
            Console.WriteLine("Thread pool: {0} x {1}, log thread pool: {2} x {3}, framework: {4}", server.ThreadPooling, server.ThreadPoolingCount, server.LogThreadPoolingPriority, server.LogThreadPoolingCount, server.FrameworkVersion)
            Console.WriteLine("Trace: {0} {1}, IPC retries: {2} every {3} s", server.Trace, server.TraceFile, server.IPCRetryCount, server.IPCRetryInterval)
            ' Only user and CPU licences get their own wording; any other licence type is printed
            ' as an evaluation with its expiry date.
            Select Case server.LicenseType
                Case Server.LICENSETYPEENUM.Users : Console.WriteLine("Licence: {0}, {1} users, CPUs {2}", server.LicenseKey, server.NumberofUsers, server.CPUConfig)
                Case Server.LICENSETYPEENUM.CPU : Console.WriteLine("Licence: {0}, {1} processors, CPUs {2}", server.LicenseKey, server.NumberofProcessors, server.CPUConfig)
                Case Else : Console.WriteLine("Licence: {0}, evaluation until {1:yyyy-MM-dd}, CPUs {2}", server.LicenseKey, server.ServerExpiryDate, server.CPUConfig)
            End Select
            For Each item As ServerListItem In manager.GetServerList()
                Console.WriteLine("Listed server: {0}:{1}", item.Name, item.Port)
            Next
            Dim profiles As ErrorProfiles = manager.GetErrorProfiles()
            For Each profile As ErrorProfile In profiles
                Console.WriteLine("Error profile {0}: {1}", profile.ID, profile.Name)
            Next
            ' Only the first error profile is queried, so the run needs at least one profile; the
            ' same holds for process sets further down.
            For Each item As ErrorLogItem In manager.GetErrorLogs(profiles.Item(0).ID)
                Console.WriteLine("Error {0} of '{1}': {2} ({3}, {4:yyyy-MM-dd HH:mm}) in {5}, instance {6}, at {7}", item.ID, profiles.Item(0).Name, item.Description, item.TypeDescription, item.ErrorDate, item.ProcessName, item.ProcInstID, item.ErrorItemName)
            Next
            Dim procSets As ProcessSets = manager.GetProcSets()
            For Each procSet As ProcessSet In procSets
                Console.WriteLine("Process set {0}: {1} (default version {2})", procSet.ProcSetID, procSet.FullName, procSet.ProcID)
            Next
            For Each instance As ProcessInstance In manager.GetProcessInstancesProcSet(procSets.Item(0).ProcSetID)
                Console.WriteLine("Instance {0} of '{1}': {2}, status {3}, started {4:yyyy-MM-dd HH:mm} by {5}", instance.ID, procSets.Item(0).FullName, instance.Folio, instance.Status, instance.StartDate, instance.Originator)
            Next
            ' Logout is reached only when every call above succeeded; any exception skips it.
            manager.Logout()
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module
