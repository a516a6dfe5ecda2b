' Stand-in for the workflow server's log-on and settings commands: the logged-on user and whether
' that user is an administrator (the root's User and Admin), the server settings, the licence
' figures and the list of servers. Tables:
'   <ServerSettings ServerID= DBServer= DBName= DBUser= DBPassword= DBUseWinAuth= LogDBServer= LogDBName=
'     LogDBUser= LogDBPassword= LogDBUseWinAuth= Anonymous= UMName= UMAssembly= UMType= UMData= ManagedUsers=
'     ThreadPooling= ThreadPoolingCount= LogThreadPoolingPriority= LogThreadPoolingCount= FrameworkVersion=
'     Trace= TraceFile= IPCRetryCount= IPCRetryInterval=/>
'   <ServerInfo Version= LicenseKey= SystemKey= LicenseType=(Users|CPU|Evaluation) Users= Processors= ExpiryDate= CPUConfig=(comma list)/>
'   <ServerList><Server Name= Port=/></ServerList>
Imports SourceCode.K2CSC

Namespace WorkflowServer

    Partial Public Class ServerHost
        Private Shared ReadOnly LicenseTypes() As String = {"", "Users", "CPU", "Evaluation"}

        ' The light block (id, name, port, user manager; from version 4 the worklist flag), then the
        ' admin flag and the logged-on user.
        Private Sub GetServerSettingsLight(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim settings As XmlElement = Section("ServerSettings")
            AddServer(settings, Reply)
            AddUserManager(settings, Reply)
            If Reply.Version >= 4 Then Reply.AddBool(Bool(settings, "ManagedUsers"))
            Reply.AddBool(Bool(Data, "Admin"))
            Reply.AddString(Data.GetAttribute("User"))
        End Sub

        ' The full block: the win-auth flags and the IPC retry pair from version 2, the thread-pool
        ' and trace block from version 1.
        Private Sub GetServerSettings(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim settings As XmlElement = Section("ServerSettings")
            AddServer(settings, Reply)
            For Each prefix As String In New String() {"DB", "LogDB"}
                AddSettingTexts(settings, Reply, prefix & "Server", prefix & "Name", prefix & "User", prefix & "Password")
                If Reply.Version >= 2 Then Reply.AddBool(Bool(settings, prefix & "UseWinAuth"))
            Next
            AddUserManager(settings, Reply)
            If Reply.Version >= 1 Then
                AddSettingTexts(settings, Reply, "ThreadPooling")
                Reply.AddInt16(CShort(Int(settings, "ThreadPoolingCount")))
                AddSettingTexts(settings, Reply, "LogThreadPoolingPriority")
                Reply.AddInt16(CShort(Int(settings, "LogThreadPoolingCount")))
                AddSettingTexts(settings, Reply, "FrameworkVersion")
                Reply.AddBool(Bool(settings, "Trace"))
                AddSettingTexts(settings, Reply, "TraceFile")
            End If
            If Reply.Version >= 2 Then
                Reply.AddInt32(CInt(Int(settings, "IPCRetryCount")))
                Reply.AddInt32(CInt(Int(settings, "IPCRetryInterval")))
            End If
        End Sub

        ' The settings list (<Root><ServerSetting Name= Value=/>...</Root>), then the database, log
        ' database, thread-pool and trace fields in the order the client sends them.
        Private Sub UpdateServerSettings(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim settings As XmlElement = Section("ServerSettings")
            settings.SetAttribute("ServerID", CStr(Request.GetInt32()))
            Dim list As New XmlDocument
            list.LoadXml(Request.GetString())
            For Each setting As XmlElement In list.SelectNodes("Root/ServerSetting")
                settings.SetAttribute(setting.GetAttribute("Name"), setting.GetAttribute("Value"))
            Next
            For Each prefix As String In New String() {"DB", "LogDB"}
                For Each name As String In New String() {"Server", "Name", "User", "Password"}
                    settings.SetAttribute(prefix & name, Request.GetString())
                Next
                settings.SetAttribute(prefix & "UseWinAuth", CStr(Request.GetBool()))
            Next
            settings.SetAttribute("ThreadPooling", Request.GetString())
            settings.SetAttribute("ThreadPoolingCount", CStr(Request.GetInt16()))
            settings.SetAttribute("LogThreadPoolingPriority", Request.GetString())
            settings.SetAttribute("LogThreadPoolingCount", CStr(Request.GetInt16()))
            settings.SetAttribute("FrameworkVersion", Request.GetString())
            settings.SetAttribute("Trace", CStr(Request.GetBool()))
            settings.SetAttribute("TraceFile", Request.GetString())
        End Sub

        Private Sub SaveAnonymous(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Section("ServerSettings").SetAttribute("Anonymous", CStr(Request.GetBool()))
        End Sub

        ' The admin flag, and when it is off, the user it refuses.
        Private Sub ValidateAdmin(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Reply.AddBool(Bool(Data, "Admin"))
            Reply.AddString(If(Bool(Data, "Admin"), "", Data.GetAttribute("User")))
        End Sub

        ' Server version, licence key, (from version 2) system key, licence code with its users,
        ' processors or expiry date, then one byte a CPU in the configuration.
        Private Sub GetServerInfo(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim info As XmlElement = Section("ServerInfo")
            Reply.AddInt32(CInt(Int(info, "Version")))
            AddSettingTexts(info, Reply, "LicenseKey")
            If Reply.Version >= 2 Then AddSettingTexts(info, Reply, "SystemKey")
            Dim code As Integer = Math.Max(0, Array.IndexOf(LicenseTypes, info.GetAttribute("LicenseType")))
            Reply.AddByte(CByte(code))
            Select Case code
                Case 1 : Reply.AddInt32(CInt(Int(info, "Users")))
                Case 2 : Reply.AddByte(CByte(Int(info, "Processors")))
                Case 3 : Reply.AddDateTime(DateOf(info, "ExpiryDate"))
            End Select
            For Each cpu As String In info.GetAttribute("CPUConfig").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                Reply.AddByte(Byte.Parse(cpu))
            Next
        End Sub

        ' The port, the licence key as given, then one byte a CPU up to the end of the request.
        Private Sub SaveServerInfo(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Data.SetAttribute("Port", CStr(Request.GetInt32()))
            Dim info As XmlElement = Section("ServerInfo")
            info.SetAttribute("LicenseKey", Request.GetString())
            Dim cpus As New List(Of String)
            Do Until Request.Position >= Request.Size
                cpus.Add(CStr(Request.GetByte()))
            Loop
            info.SetAttribute("CPUConfig", String.Join(",", cpus.ToArray()))
        End Sub

        Private Sub GetServerList(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim servers As List(Of XmlElement) = Items("ServerList/Server")
            Reply.AddInt32(servers.Count)
            For Each server As XmlElement In servers
                Reply.AddString(server.GetAttribute("Name"))
                Reply.AddInt32(CInt(Int(server, "Port")))
            Next
        End Sub

        ' Id, name and port as the client keeps them (the port as text).
        Private Sub AddServer(ByVal Settings As XmlElement, ByVal Reply As ArchiveX)
            Reply.AddInt32(CInt(Int(Settings, "ServerID")))
            Reply.AddString(Name)
            Reply.AddString(CStr(Port))
        End Sub

        Private Sub AddUserManager(ByVal Settings As XmlElement, ByVal Reply As ArchiveX)
            Reply.AddBool(Bool(Settings, "Anonymous"))
            AddSettingTexts(Settings, Reply, "UMName", "UMAssembly", "UMType", "UMData")
        End Sub

        Private Shared Sub AddSettingTexts(ByVal Element As XmlElement, ByVal Reply As ArchiveX, ByVal ParamArray Names() As String)
            For Each name As String In Names
                Reply.AddString(Element.GetAttribute(name))
            Next
        End Sub
    End Class

End Namespace
