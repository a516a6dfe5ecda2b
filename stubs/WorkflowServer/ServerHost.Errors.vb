' Stand-in for the workflow server's error profiles, error log and repairs, its destination
' queues and its string tables. Tables: <ErrorProfiles><ErrorProfile/></ErrorProfiles>,
' <ErrorLog><Error/></ErrorLog>, <CodeItems><CodeItem>code text</CodeItem></CodeItems>,
' <IPCErrors><IPCError/></IPCErrors> and <IPCReturnErrors><IPCReturnError/></IPCReturnErrors>
' (keyed by the error's ObjectID), <DestQueues><DestQueue/></DestQueues> and
' <StringTables><StringTable Folder=""><Entry/></StringTable></StringTables>.
Imports SourceCode.K2CSC

Namespace WorkflowServer

    Partial Public Class ServerHost
        ' The kinds of error a profile can select, in the order of its flags. An error's Kind
        ' attribute names one of them, and the profile's attribute of that name switches it on.
        Private Shared ReadOnly ErrorKinds() As String = {"LineRule", "PrecedingRule", "StartRule", "DestinationRule", "SucceedingRule", "EscalationRule", "EscalationAction", "ServerEventCode", "ClientEventCode", "IPC"}

        Private Sub GetErrorProfiles(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim profiles As List(Of XmlElement) = Items("ErrorProfiles/ErrorProfile")
            Reply.AddInt32(profiles.Count)
            For Each profile As XmlElement In profiles
                Reply.AddInt64(Int(profile, "ID"))
                Reply.AddString(profile.GetAttribute("Name"))
                Reply.AddInt64(Int(profile, "ProcSetID"))
                Reply.AddString(profile.GetAttribute("ProcSetName"))
                Reply.AddBool(Bool(profile, "UseFromDate"))
                Reply.AddDateTime(DateOf(profile, "FromDate"))
                Reply.AddBool(Bool(profile, "UseToDate"))
                Reply.AddDateTime(DateOf(profile, "ToDate"))
                For Each kind As String In ErrorKinds
                    Reply.AddBool(Bool(profile, kind))
                Next
            Next
        End Sub

        ' The client's ID is passed over: the server gives the new profile its own.
        Private Sub InsertErrorProfile(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Request.GetInt64()
            Dim profile As XmlElement = AddItem(Section("ErrorProfiles"), "ErrorProfile", "ID", NextID("ErrorProfiles/ErrorProfile"))
            ReadProfile(Request, profile)
            Reply.AddInt64(Int(profile, "ID"))
        End Sub

        Private Sub UpdateErrorProfile(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim profile As XmlElement = ItemWithID("ErrorProfiles/ErrorProfile", Request.GetInt64())
            If profile IsNot Nothing Then ReadProfile(Request, profile)
            Reply.AddBool(profile IsNot Nothing)
        End Sub

        Private Sub DeleteErrorProfile(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim profile As XmlElement = ItemWithID("ErrorProfiles/ErrorProfile", Request.GetInt64())
            If profile IsNot Nothing Then profile.ParentNode.RemoveChild(profile)
            Reply.AddBool(profile IsNot Nothing)
        End Sub

        ' The profile's fields after its ID, in the order ErrorProfile.Save writes them.
        Private Sub ReadProfile(ByVal Request As ArchiveX, ByVal Profile As XmlElement)
            Profile.SetAttribute("Name", Request.GetString())
            Profile.SetAttribute("ProcSetID", CStr(Request.GetInt64()))
            Profile.SetAttribute("ProcSetName", Request.GetString())
            Profile.SetAttribute("UseFromDate", XmlConvert.ToString(Request.GetBool()))
            Profile.SetAttribute("FromDate", Request.GetDateTime().ToString("s"))
            Profile.SetAttribute("UseToDate", XmlConvert.ToString(Request.GetBool()))
            Profile.SetAttribute("ToDate", Request.GetDateTime().ToString("s"))
            For Each kind As String In ErrorKinds
                Profile.SetAttribute(kind, XmlConvert.ToString(Request.GetBool()))
            Next
        End Sub

        ' The errors the profile selects: of a kind it switches on, of its process set (or any
        ' when it names none), and within the dates it uses. ObjectID follows from version 2.
        Private Sub GetErrorLogs(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim profile As XmlElement = ExistingItem("ErrorProfiles/ErrorProfile", Request.GetInt64(), "error profile")
            Dim errors As New List(Of XmlElement)
            For Each item As XmlElement In Items("ErrorLog/Error")
                If Bool(profile, item.GetAttribute("Kind")) _
                    AndAlso (Int(profile, "ProcSetID") = 0 OrElse Int(profile, "ProcSetID") = Int(item, "ProcSetID")) _
                    AndAlso (Not Bool(profile, "UseFromDate") OrElse DateOf(item, "Date") >= DateOf(profile, "FromDate")) _
                    AndAlso (Not Bool(profile, "UseToDate") OrElse DateOf(item, "Date") <= DateOf(profile, "ToDate")) Then errors.Add(item)
            Next
            Reply.AddInt32(errors.Count)
            For Each item As XmlElement In errors
                Reply.AddInt64(Int(item, "ID"))
                Reply.AddInt64(Int(item, "TypeID"))
                Reply.AddString(item.GetAttribute("TypeDescription"))
                Reply.AddString(item.GetAttribute("Description"))
                Reply.AddDateTime(DateOf(item, "Date"))
                Reply.AddString(item.GetAttribute("ProcName"))
                Reply.AddString(item.GetAttribute("ItemName"))
                Reply.AddInt64(Int(item, "CodeID"))
                Reply.AddInt64(Int(item, "ProcInstID"))
                If Reply.Version >= 2 Then Reply.AddInt64(Int(item, "ObjectID"))
            Next
        End Sub

        Private Sub GetCodeItem(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim code As XmlElement = ExistingItem("CodeItems/CodeItem", Request.GetInt64(), "code item")
            Reply.AddInt64(Int(code, "ID"))
            Reply.AddString(code.InnerText)
            Reply.AddString(code.GetAttribute("Name"))
            Reply.AddInt32(CInt(Int(code, "Type")))
        End Sub

        Private Sub GetIPCErrorDetails(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim details As XmlElement = ExistingItem("IPCErrors/IPCError", Request.GetInt64(), "IPC error")
            Reply.AddInt64(Int(details, "ID"))
            Reply.AddString(details.GetAttribute("Server"))
            Reply.AddInt32(CInt(Int(details, "Port")))
            Reply.AddString(details.GetAttribute("ConnectionString"))
            Reply.AddString(details.GetAttribute("Process"))
        End Sub

        Private Sub GetIPCReturnErrorDetails(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim details As XmlElement = ExistingItem("IPCReturnErrors/IPCReturnError", Request.GetInt64(), "IPC return error")
            Reply.AddInt64(Int(details, "ID"))
            Reply.AddString(details.GetAttribute("Server"))
            Reply.AddInt32(CInt(Int(details, "Port")))
        End Sub

        ' Runs the error's code again with the text given (process instance 0: any instance); the
        ' repaired error leaves the log.
        Private Sub RepairError(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            ' Unlike the server, this stub runs nothing: it only overwrites the text of the
            ' error's code item, when that item exists, and takes the error out of the log.
            Dim procInstID As Integer = Request.GetInt32()
            Dim item As XmlElement = ExistingItem("ErrorLog/Error", Request.GetInt32(), "error")
            If procInstID <> 0 AndAlso procInstID <> Int(item, "ProcInstID") Then Throw New Exception("The error " & item.GetAttribute("ID") & " is not of the process instance " & procInstID & ".")
            Dim code As XmlElement = ItemWithID("CodeItems/CodeItem", Int(item, "CodeID"))
            If code IsNot Nothing Then code.InnerText = Request.GetString()
            item.ParentNode.RemoveChild(item)
        End Sub

        ' Sends the IPC call again to the server and process given; only an IPC error can be.
        Private Sub RepairIPCError(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            ' Unlike the server, this stub sends no IPC call: it only stores the new server, port,
            ' connection string and process on the IPC error record and takes the error out of the
            ' log.
            Dim item As XmlElement = ExistingItem("ErrorLog/Error", Request.GetInt32(), "error")
            Dim details As XmlElement = ExistingItem("IPCErrors/IPCError", Int(item, "ObjectID"), "IPC error")
            details.SetAttribute("Server", Request.GetString())
            details.SetAttribute("Port", CStr(Request.GetInt32()))
            details.SetAttribute("ConnectionString", Request.GetString())
            details.SetAttribute("Process", Request.GetString())
            item.ParentNode.RemoveChild(item)
        End Sub

        Private Sub RepairIPCReturnError(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            ' No call is sent here either: only the stored server and port of the return error
            ' change, and the error leaves the log.
            Dim item As XmlElement = ExistingItem("ErrorLog/Error", Request.GetInt32(), "error")
            Dim details As XmlElement = ExistingItem("IPCReturnErrors/IPCReturnError", Int(item, "ObjectID"), "IPC return error")
            details.SetAttribute("Server", Request.GetString())
            details.SetAttribute("Port", CStr(Request.GetInt32()))
            item.ParentNode.RemoveChild(item)
        End Sub

        Private Sub GetDestQueues(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim queues As List(Of XmlElement) = Items("DestQueues/DestQueue")
            Reply.AddInt32(queues.Count)
            For Each queue As XmlElement In queues
                Reply.AddInt32(CInt(Int(queue, "ID")))
                Reply.AddString(queue.GetAttribute("Name"))
                Reply.AddString(queue.GetAttribute("Root"))
                Reply.AddString(queue.GetAttribute("Data"))
                Reply.AddInt32(CInt(Int(queue, "Interval")))
            Next
        End Sub

        Private Sub SaveDestQueue(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            ExistingItem("DestQueues/DestQueue", Request.GetInt32(), "destination queue").SetAttribute("Interval", CStr(Request.GetInt32()))
        End Sub

        ' Works the queue now rather than at its next interval.
        Private Sub RefreshDestQueue(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            ' This stub works no queue: it only stamps a Refreshed attribute with the local time,
            ' and GetDestQueues does not send that attribute back.
            ExistingItem("DestQueues/DestQueue", Request.GetInt32(), "destination queue").SetAttribute("Refreshed", DateTime.Now.ToString("s"))
        End Sub

        ' An unknown folder has an empty table.
        Private Sub GetStringTable(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Dim folder As String = Request.GetString()
            Dim entries As List(Of XmlElement) = StringEntries(folder)
            Reply.AddInt32(entries.Count)
            Reply.AddString(folder)
            For Each entry As XmlElement In entries
                Reply.AddString(entry.GetAttribute("Name"))
                Reply.AddString(entry.GetAttribute("Value"))
            Next
        End Sub

        ' A batch of changes, each a byte (1 add, 2 edit, 3 delete), the folder, then its fields.
        Private Sub SaveStringTable(ByVal Request As ArchiveX, ByVal Reply As ArchiveX)
            Do While Request.Position < Request.Size
                Dim change As Byte = Request.GetByte()
                Dim folder As String = Request.GetString()
                If change = 1 Then
                    AddItem(StringTableOf(folder), "Entry", "Name", Request.GetString(), "Value", Request.GetString())
                    Continue Do
                End If
                Dim name As String = Request.GetString()
                Dim entry As XmlElement = StringEntries(folder).Find(Function(e) e.GetAttribute("Name") = name)
                If entry Is Nothing Then Throw New Exception("The string table of '" & folder & "' has no entry '" & name & "'.")
                If change = 3 Then
                    entry.ParentNode.RemoveChild(entry)
                Else
                    entry.SetAttribute("Name", Request.GetString())
                    entry.SetAttribute("Value", Request.GetString())
                End If
            Loop
        End Sub

        Private Function StringEntries(ByVal Folder As String) As List(Of XmlElement)
            Return Items("StringTables/StringTable/Entry").FindAll(Function(e) DirectCast(e.ParentNode, XmlElement).GetAttribute("Folder") = Folder)
        End Function

        Private Function StringTableOf(ByVal Folder As String) As XmlElement
            Dim table As XmlElement = Items("StringTables/StringTable").Find(Function(t) t.GetAttribute("Folder") = Folder)
            Return If(table, AddItem(Section("StringTables"), "StringTable", "Folder", Folder))
        End Function
    End Class

End Namespace
