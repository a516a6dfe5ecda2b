Imports System.Reflection
Imports SourceCode.K2Mng
Imports Xunit

' Log on, admin rights and the server settings of the workflow server.
Public Class K2ManagerServerTests
    ''' <summary>
    ''' One ServerSettings element with every setting as an attribute, a ServerInfo element with the
    ''' Users licence type and two nodes in the server list; the attribute quotes are doubled inside
    ''' the Visual Basic string.
    ''' </summary>
    Private Const Settings As String = _
        "<ServerSettings ServerID=""7"" DBServer=""db1"" DBName=""Workflow"" DBUser=""wf"" DBPassword=""pw"" DBUseWinAuth=""true"" " & _
        "LogDBServer=""db2"" LogDBName=""WorkflowLog"" LogDBUser=""log"" LogDBPassword=""lpw"" LogDBUseWinAuth=""true"" Anonymous=""true"" " & _
        "UMName=""ADS"" UMAssembly=""um.dll"" UMType=""UM.Type"" UMData=""data"" ManagedUsers=""false"" ThreadPooling=""Normal"" " & _
        "ThreadPoolingCount=""10"" LogThreadPoolingPriority=""Low"" LogThreadPoolingCount=""5"" FrameworkVersion=""v4"" Trace=""true"" " & _
        "TraceFile=""trace.log"" IPCRetryCount=""3"" IPCRetryInterval=""60"" />" & _
        "<ServerInfo Version=""3"" LicenseKey=""LK"" SystemKey=""SK"" LicenseType=""Users"" Users=""25"" CPUConfig=""0,1,3"" />" & _
        "<ServerList><Server Name=""node1"" Port=""5252"" /><Server Name=""node2"" Port=""5353"" /></ServerList>"

    ''' <summary>
    ''' Runs the action, requires it to throw, and returns the message so its exact text can be
    ''' compared.
    ''' </summary>
    Private Shared Function Refusal(ByVal Action As Action) As String
        Return Assert.ThrowsAny(Of Exception)(Action).Message
    End Function

    <Fact>
    Public Sub LoginLoadsLightSettingsAndRefusesAWrongServer()
        ' Only the data is written here; the manager is built by hand so that Login itself is
        ' tested.
        WriteData(Settings)
        Dim manager As New K2Manager
        Assert.True(manager.Login("localhost", 5252))
        Assert.Equal("DEMO\Administrator", manager.Server.LoggedOnUser)
        Assert.True(manager.Server.AdminRights)
        Assert.Equal(7, manager.Server.ServerID)
        Assert.Equal("UM.Type", manager.Server.UMType)
        ' The data's ManagedUsers value of false is what the worklist flag shows after Login.
        Assert.False(manager.Server.ManagedUsersEnableForWorklist)

        ' An empty connection string goes the first way; any other is passed on.
        Assert.True(New K2Manager().Login("localhost", 5252, " "))
        Assert.True(New K2Manager().Login("localhost", 5252, "Integrated=True"))
        ' A server other than localhost is refused with an exception naming server and port, and
        ' so is port 1 even when a connection string is given.
        Assert.Equal("Could not connect to the server 'elsewhere' on port 5252.", Refusal(Function() New K2Manager().Login("elsewhere", 5252)))
        Assert.Equal("Could not connect to the server 'localhost' on port 1.", Refusal(Function() New K2Manager().Login("localhost", 1, "x")))

        manager.Logout()
        ' After Logout, calls fail with a message that differs from the one a manager that never
        ' logged on gets.
        Assert.Equal("The client is not connected.", Refusal(Sub() manager.GetServerList()))
    End Sub

    <Fact>
    Public Sub AdminCallsRefuseWithoutLogOnOrAdminRights()
        Dim nobody As New K2Manager
        Assert.StartsWith("Please log on", Refusal(AddressOf nobody.ValidateAdminRights))
        Assert.StartsWith("Please log on", Refusal(Sub() nobody.GetServerList()))
        ' A manager with Server set to Nothing is refused the same way as one that never logged
        ' on.
        nobody.Server = Nothing
        Assert.StartsWith("Please log on", Refusal(AddressOf nobody.ValidateAdminRights))

        ' ValidateAdmin is not public on Server, so it is reached through reflection, and Invoke
        ' wraps anything it throws in TargetInvocationException.
        Dim validateAdmin As MethodInfo = GetType(Server).GetMethod("ValidateAdmin", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim admin As K2Manager = LogOn(Settings)
        admin.ValidateAdminRights()
        Assert.True(CBool(validateAdmin.Invoke(admin.Server, Nothing)))

        ' A user without admin rights is refused at manager level in a message that quotes the
        ' user name; the Server check further down uses a different wording.
        Dim clerk As K2Manager = LogOn(Settings, Admin:=False, User:="DEMO\Ben")
        Dim refused As String = "The User : 'DEMO\Ben' does not have the necessary rights to perform this action, please contact your System Administrator"
        Assert.Equal(refused, Refusal(AddressOf clerk.ValidateAdminRights))
        Assert.Equal(refused, Refusal(Sub() clerk.GetServerList()))
        Assert.Equal(refused, Refusal(Sub() clerk.UpdateServerSettings()))
        Dim ex As Exception = Assert.Throws(Of TargetInvocationException)(Sub() validateAdmin.Invoke(clerk.Server, Nothing))
        Assert.Equal("DEMO\Ben does not have the necessary rights to perform this action, please contact your Administrator", ex.InnerException.Message)
        ' A refusal without a reason gives the general text.
        Dim unnamed As K2Manager = LogOn(Settings, Admin:=False, User:="")
        ex = Assert.Throws(Of TargetInvocationException)(Sub() validateAdmin.Invoke(unnamed.Server, Nothing))
        Assert.Equal("The User does not have the necessary rights to perform this action, please contact your Administrator", ex.InnerException.Message)
    End Sub

    <Fact>
    Public Sub ServerSettingsFollowTheClientVersion()
        ' At client version 4 every setting and every licence field in the data is read.
        Dim high As K2Manager = LogOn(Settings, ClientVersion:=4)
        high.Server.LoadServerSettings()
        high.Server.LoadServerInfo()
        With high.Server
            Assert.Equal({"db1", "Workflow", "wf", "pw", "db2", "WorkflowLog", "log", "lpw"}, New String() {.DBServer, .DBName, .DBUser, .DBPassword, .LogDBServer, .LogDBName, .LogDBUser, .LogDBPassword})
            Assert.True(.DBUseWinAuth AndAlso .LogDBUseWinAuth AndAlso .AllowAnonymous AndAlso .Trace)
            Assert.Equal({"Normal", "Low", "v4", "trace.log"}, New String() {.ThreadPooling, .LogThreadPoolingPriority, .FrameworkVersion, .TraceFile})
            Assert.Equal({10, 5, 3, 60}, New Integer() {.ThreadPoolingCount, .LogThreadPoolingCount, .IPCRetryCount, .IPCRetryInterval})
            Assert.Equal({"LK", "SK", "0,1,3"}, New String() {.LicenseKey, .SystemKey, .CPUConfig})
            Assert.Equal(Server.LICENSETYPEENUM.Users, .LicenseType)
            Assert.Equal(25, .NumberofUsers)
        End With

        ' Version 1 carries the thread-pool block but neither the win-auth flags, the IPC pair,
        ' the worklist flag nor the system key.
        Dim low As K2Manager = LogOn(Settings, ClientVersion:=1)
        low.Server.LoadServerSettings()
        low.Server.LoadServerInfo()
        With low.Server
            ' At version 1 SystemKey comes back empty although the data holds one, while the other
            ' strings are still read.
            Assert.Equal({"WorkflowLog", "UM.Type", "trace.log", "LK", "", "0,1,3"}, New String() {.LogDBName, .UMType, .TraceFile, .LicenseKey, .SystemKey, .CPUConfig})
            Assert.False(.DBUseWinAuth OrElse .LogDBUseWinAuth)
            ' The data's false for ManagedUsers is not applied at this version.
            Assert.True(.ManagedUsersEnableForWorklist)
            ' The thread-pool count is read, but both IPC values stay 0.
            Assert.Equal({10, 0, 0}, New Integer() {.ThreadPoolingCount, .IPCRetryCount, .IPCRetryInterval})
        End With
    End Sub

    <Fact>
    Public Sub LoadServerInfoReadsEachLicenceType()
        ' A CPU licence reads Processors into a byte and keeps the CPUConfig text.
        Dim cpu As Server = LogOn("<ServerInfo LicenseType=""CPU"" Processors=""4"" CPUConfig=""2"" />").Server
        cpu.LoadServerInfo()
        Assert.Equal(Server.LICENSETYPEENUM.CPU, cpu.LicenseType)
        Assert.Equal(CByte(4), cpu.NumberofProcessors)
        Assert.Equal("2", cpu.CPUConfig)

        Dim evaluation As Server = LogOn("<ServerInfo LicenseType=""Evaluation"" ExpiryDate=""2030-06-30"" />").Server
        evaluation.LoadServerInfo()
        Assert.Equal(Server.LICENSETYPEENUM.Evaluation, evaluation.LicenseType)
        Assert.Equal(New DateTime(2030, 6, 30), evaluation.ServerExpiryDate)
        ' With no CPUConfig attribute, CPUConfig is an empty string rather than Nothing.
        Assert.Equal("", evaluation.CPUConfig)

        ' An unknown licence code reads no figure and leaves the licence type as it was.
        Dim unknown As Server = LogOn("<ServerInfo LicenseType=""Site"" CPUConfig=""5,6"" />").Server
        ' The type is preset to CPU to show that an unknown code does not reset it.
        unknown.LicenseType = Server.LICENSETYPEENUM.CPU
        unknown.LoadServerInfo()
        Assert.Equal(Server.LICENSETYPEENUM.CPU, unknown.LicenseType)
        Assert.Equal("5,6", unknown.CPUConfig)
    End Sub

    <Fact>
    Public Sub SavedSettingsAndServerInfoAreReadBack()
        Dim manager As K2Manager = LogOn(Settings)
        With manager.Server
            .LoadServerSettings()
            .AllowAnonymous = False
            .UMName = "External"
            ' The value holds an ampersand, quotes and angle brackets, so it tests escaping when
            ' saved and read back.
            .UMData = "Sales & ""Staff"" <all>"
            .ManagedUsersEnableForWorklist = True
            .DBName = "Workflow2"
            .LogDBUseWinAuth = False
            .ThreadPoolingCount = 20
            .TraceFile = "other.log"
            .IPCRetryInterval = 90
        End With
        Assert.True(CBool(manager.UpdateServerSettings()))
        ' SaveServerInfo moves the server to port 6000, which is why the old port is refused below
        ' and the next log-on uses 6000.
        Assert.True(manager.Server.SaveServerInfo(6000, "LK2", "4,0,7"))

        Assert.Equal("Could not connect to the server 'localhost' on port 5252.", Refusal(Function() New K2Manager().Login("localhost", 5252)))
        Dim again As New K2Manager
        again.Login("localhost", 6000)
        again.Server.LoadServerSettings()
        again.Server.LoadServerInfo()
        With again.Server
            Assert.False(.AllowAnonymous OrElse .LogDBUseWinAuth)
            ' DBUseWinAuth was not touched and keeps its True, while the log database flag saved
            ' as False stays False.
            Assert.True(.ManagedUsersEnableForWorklist AndAlso .DBUseWinAuth)
            ' Port reads back as the string "6000".
            Assert.Equal({"External", "Sales & ""Staff"" <all>", "Workflow2", "other.log", "6000", "LK2", "4,0,7"}, New String() {.UMName, .UMData, .DBName, .TraceFile, .Port, .LicenseKey, .CPUConfig})
            ' IPCRetryCount was not changed and keeps the 3 from the data.
            Assert.Equal({20, 90, 3}, New Integer() {.ThreadPoolingCount, .IPCRetryInterval, .IPCRetryCount})
        End With

        ' A single CPU goes without a comma; an empty list fails the byte conversion.
        again.Server.SaveServerInfo(6000, "LK2", "2")
        again.Server.LoadServerInfo()
        Assert.Equal("2", again.Server.CPUConfig)
        Refusal(Sub() again.Server.SaveServerInfo(6000, "LK2", ""))

        Dim list As ServerList = again.GetServerList()
        ' The server list is not affected by the saves and still holds the two nodes in data
        ' order.
        Assert.Equal(2, list.Count)
        Assert.Equal({"node1:5252", "node2:5353"}, New String() {list.Item(0).Name & ":" & list.Item(0).Port, list.Item(1).Name & ":" & list.Item(1).Port})
    End Sub
End Class
