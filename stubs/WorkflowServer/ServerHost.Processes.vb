' Stand-in for the workflow server's process catalogue and instances: its process folders, the
' process sets in them, their versions (with the activities each version defines), the user and
' group permissions on each set, and the process instances with the activities they went through.
' Instance status codes kept here: 1 running, 2 stopped, 3 completed.
Imports SourceCode.K2CSC

Namespace WorkflowServer

    Partial Public Class ServerHost
        Private Const InstanceRunning As Short = 1
        Private Const InstanceStopped As Short = 2

        Private Sub GetProcessFolders(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            WriteFolders(Reply, Items("ProcessFolders/Folder"), "")
        End Sub

        ' Each folder: its name and primary flag, its subfolders in full, then the process sets in it.
        Private Sub WriteFolders(ByVal Reply As ArchiveX, ByVal Folders As List(Of XmlElement), ByVal Parent As String)
            Reply.AddInt32(Folders.Count)
            For Each folder As XmlElement In Folders
                Dim path As String = Parent & folder.GetAttribute("Name")
                Reply.AddString(folder.GetAttribute("Name"))
                Reply.AddBool(Bool(folder, "Primary"))
                WriteFolders(Reply, folder.SelectNodes("Folder").Cast(Of XmlElement)().ToList(), path & "\")
                Dim sets As List(Of XmlElement) = Items("ProcSets/ProcSet").FindAll(Function(s) String.Equals(s.GetAttribute("Folder"), path, StringComparison.OrdinalIgnoreCase))
                Reply.AddInt32(sets.Count)
                sets.ForEach(Sub(s) WriteProcSet(Reply, s))
            Next
        End Sub

        Private Sub GetProcSets(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim sets As List(Of XmlElement) = Items("ProcSets/ProcSet")
            Reply.AddInt32(sets.Count)
            sets.ForEach(Sub(s) WriteProcSet(Reply, s))
        End Sub

        ' A set's ProcID is its default version.
        Private Sub WriteProcSet(ByVal Reply As ArchiveX, ByVal ProcSet As XmlElement)
            Dim defaults As List(Of XmlElement) = Versions(Int(ProcSet, "ID")).FindAll(Function(v) Bool(v, "Default"))
            Reply.AddString(ProcSet.GetAttribute("Name"))
            Reply.AddString(ProcSet.GetAttribute("Description"))
            Reply.AddString(FullNameOf(ProcSet))
            Reply.AddString(ProcSet.GetAttribute("Folder"))
            Reply.AddInt32(CInt(Int(ProcSet, "ID")))
            Reply.AddInt32(If(defaults.Count = 0, 0, CInt(Int(defaults(0), "ID"))))
        End Sub

        Private Sub GetProcessVersions(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim list As List(Of XmlElement) = Versions(Request.GetInt32())
            Reply.AddInt32(list.Count)
            For Each version As XmlElement In list
                Reply.AddInt32(CInt(Int(version, "ID")))
                Reply.AddString(version.GetAttribute("MetaData"))
                Reply.AddInt16(CShort(Int(version, "Priority")))
                Reply.AddInt32(CInt(Int(version, "ExpectedDuration")))
                Reply.AddString(version.GetAttribute("BusinessOwner"))
                Reply.AddString(version.GetAttribute("TechnicalOwner"))
                Reply.AddString(version.GetAttribute("ExportUser"))
                Reply.AddInt16(CShort(Int(version, "Version")))
                Reply.AddDateTime(DateOf(version, "Date"))
                Reply.AddBool(Bool(version, "Default"))
            Next
        End Sub

        ' Makes one version the default of its set (named by full name); the others lose the flag.
        Private Sub SaveProcVerDefault(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim name As String = Request.GetString()
            Dim procID As Integer = Request.GetInt32()
            Dim procSet As XmlElement = Items("ProcSets/ProcSet").Find(Function(s) String.Equals(FullNameOf(s), name, StringComparison.OrdinalIgnoreCase))
            If procSet Is Nothing Then Throw New Exception("The process set '" & name & "' does not exist.")
            Dim list As List(Of XmlElement) = Versions(Int(procSet, "ID"))
            If Not list.Exists(Function(v) Int(v, "ID") = procID) Then Throw New Exception("Process " & procID & " is no version of '" & name & "'.")
            list.ForEach(Sub(v) v.SetAttribute("Default", If(Int(v, "ID") = procID, "true", "false")))
        End Sub

        Private Sub GetProcSetUserPermissions(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim id As Integer = Request.GetInt32()
            WritePermissions(Reply, Items("ProcSetPermissions/Permission[@ProcSetID='" & id & "' and @UserName]"))
        End Sub

        Private Sub GetProcSetGroupPermissions(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim id As Integer = Request.GetInt32()
            WritePermissions(Reply, Items("ProcSetPermissions/Permission[@ProcSetID='" & id & "' and @GroupName]"))
        End Sub

        ' Permission records; the server-event right goes along from version 2.
        Private Sub WritePermissions(ByVal Reply As ArchiveX, ByVal List As List(Of XmlElement))
            Reply.AddInt32(List.Count)
            For Each permission As XmlElement In List
                Dim procSet As XmlElement = ExistingItem("ProcSets/ProcSet", Int(permission, "ProcSetID"), "process set")
                Reply.AddInt32(CInt(Int(procSet, "ID")))
                Reply.AddString(procSet.GetAttribute("Name"))
                Reply.AddString(FullNameOf(procSet))
                Reply.AddString(permission.GetAttribute("UserName"))
                Reply.AddString(permission.GetAttribute("GroupName"))
                Reply.AddBool(Bool(permission, "Admin"))
                Reply.AddBool(Bool(permission, "Start"))
                Reply.AddBool(Bool(permission, "View"))
                Reply.AddBool(Bool(permission, "ViewPart"))
                If Reply.Version >= 2 Then Reply.AddBool(Bool(permission, "ServerEvent"))
            Next
        End Sub

        ' By version and folio (0 and "" take all); the request's last field is not used here.
        Private Sub GetProcessInstances(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim procID As Integer = Request.GetInt32()
            WriteInstances(Reply, 0, procID, "", Request.GetString(), "", DateTime.MinValue, DateTime.MinValue)
        End Sub

        Private Sub GetProcessInstancesProcSet(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim procSetID As Integer = Request.GetInt32()
            WriteInstances(Reply, procSetID, 0, "", Request.GetString(), Request.GetString(), Request.GetDateTime(), Request.GetDateTime())
        End Sub

        Private Sub GetProcessInstancesAll(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            WriteInstances(Reply, 0, 0, Request.GetString(), Request.GetString(), Request.GetString(), Request.GetDateTime(), Request.GetDateTime())
        End Sub

        ' The instances that every given filter matches (0, "" and no date match all); the dates
        ' bound the start date. The set's full name goes along from version 2.
        Private Sub WriteInstances(ByVal Reply As ArchiveX, ByVal ProcSetID As Long, ByVal ProcID As Long, ByVal FullName As String, ByVal Folio As String, ByVal Originator As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime)
            Dim found As New List(Of XmlElement)
            For Each instance As XmlElement In Items("Instances/Instance")
                Dim procSet As XmlElement = ProcSetOf(Int(instance, "ProcID"))
                Dim started As DateTime = DateOf(instance, "StartDate")
                If (ProcID = 0 OrElse Int(instance, "ProcID") = ProcID) AndAlso (ProcSetID = 0 OrElse Int(procSet, "ID") = ProcSetID) _
                    AndAlso Matches(FullNameOf(procSet), FullName) AndAlso Matches(instance.GetAttribute("Folio"), Folio) AndAlso Matches(instance.GetAttribute("Originator"), Originator) _
                    AndAlso (FromDate = DateTime.MinValue OrElse started >= FromDate) AndAlso (ToDate = DateTime.MinValue OrElse started <= ToDate) Then found.Add(instance)
            Next
            Reply.AddInt32(found.Count)
            For Each instance As XmlElement In found
                Reply.AddInt32(CInt(Int(instance, "ID")))
                Reply.AddInt32(CInt(Int(instance, "ProcID")))
                Reply.AddInt16(CShort(Int(instance, "Status")))
                Reply.AddDateTime(DateOf(instance, "StartDate"))
                Reply.AddDateTime(DateOf(instance, "FinishDate"))
                Reply.AddString(instance.GetAttribute("Originator"))
                Reply.AddInt16(CShort(Int(instance, "Priority")))
                Reply.AddInt32(CInt(Int(instance, "ExpectedDuration")))
                Reply.AddString(instance.GetAttribute("Folio"))
                If Reply.Version >= 2 Then Reply.AddString(FullNameOf(ProcSetOf(Int(instance, "ProcID"))))
            Next
        End Sub

        Private Sub StartStoppedProcessInstance(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            SetInstanceStatus(Request.GetInt32(), InstanceStopped, InstanceRunning)
        End Sub

        Private Sub StopProcessInstance(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            SetInstanceStatus(Request.GetInt32(), InstanceRunning, InstanceStopped)
        End Sub

        Private Sub SetInstanceStatus(ByVal ID As Integer, ByVal FromStatus As Short, ByVal ToStatus As Short)
            Dim instance As XmlElement = ExistingItem("Instances/Instance", ID, "process instance")
            If Int(instance, "Status") <> FromStatus Then Throw New Exception("Process instance " & ID & " has status " & instance.GetAttribute("Status") & ", not " & FromStatus & ".")
            instance.SetAttribute("Status", CStr(ToStatus))
        End Sub

        ' Removes the instance with its activities; the server keeps no other log of it.
        Private Sub RemoveProcessInstance(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim instance As XmlElement = ExistingItem("Instances/Instance", Request.GetInt32(), "process instance")
            instance.ParentNode.RemoveChild(instance)
        End Sub

        ' The activities that the instance's process version defines.
        Private Sub GetProcInstActivities(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim instance As XmlElement = ExistingItem("Instances/Instance", Request.GetInt32(), "process instance")
            Dim list As List(Of XmlElement) = Items("Processes/Process[@ID='" & Int(instance, "ProcID") & "']/Activity")
            Reply.AddInt32(list.Count)
            For Each activity As XmlElement In list
                Reply.AddInt64(Int(activity, "ID"))
                Reply.AddInt64(Int(instance, "ProcID"))
                Reply.AddString(activity.GetAttribute("Name"))
                Reply.AddString(activity.GetAttribute("Description"))
                Reply.AddString(activity.GetAttribute("MetaData"))
                Reply.AddInt32(CInt(Int(activity, "Priority")))
                Reply.AddInt32(CInt(Int(activity, "ExpectedDuration")))
            Next
        End Sub

        ' Expires the instance's active activities and starts the named one of its version.
        Private Sub GotoActivity(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim instance As XmlElement = ExistingItem("Instances/Instance", Request.GetInt32(), "process instance")
            Dim name As String = Request.GetString()
            If Not Items("Processes/Process[@ID='" & Int(instance, "ProcID") & "']/Activity").Exists(Function(a) a.GetAttribute("Name") = name) Then
                Throw New Exception("The process of instance " & Int(instance, "ID") & " has no activity '" & name & "'.")
            End If
            Dim now As String = DateTime.Now.ToString("s")
            For Each activity As XmlElement In instance.SelectNodes("Activity[@Status='Active']")
                activity.SetAttribute("Status", "Expired")
                activity.SetAttribute("FinishDate", now)
            Next
            ' Unlike the server, starting the activity runs none of its events here: the stub only
            ' adds an Active activity record to the instance, and adds no worklist item.
            AddItem(instance, "Activity", "ID", NextID("Instances/Instance/Activity"), "Name", name, "Status", "Active", "StartDate", now)
        End Sub

        Private Function Versions(ByVal ProcSetID As Long) As List(Of XmlElement)
            Return Items("Processes/Process[@ProcSetID='" & ProcSetID & "']")
        End Function

        Private Function ProcSetOf(ByVal ProcID As Long) As XmlElement
            Dim version As XmlElement = ExistingItem("Processes/Process", ProcID, "process")
            Return ExistingItem("ProcSets/ProcSet", Int(version, "ProcSetID"), "process set")
        End Function

        Private Shared Function FullNameOf(ByVal ProcSet As XmlElement) As String
            Return ProcSet.GetAttribute("Folder") & "\" & ProcSet.GetAttribute("Name")
        End Function

        Private Shared Function Matches(ByVal Value As String, ByVal Filter As String) As Boolean
            Return Filter.Length = 0 OrElse String.Equals(Value, Filter, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

End Namespace
