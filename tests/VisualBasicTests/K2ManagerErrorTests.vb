Imports SourceCode.K2Mng
Imports Xunit

' Error profiles, the error log and its repairs, destination queues and string tables.
Public Class K2ManagerErrorTests
    ''' <summary>
    ''' Data shared by every test here: three error profiles, seven logged errors, one code item,
    ''' one IPC send record, one IPC return record, a destination queue and one string table folder.
    ''' Error 1 points at code item 5 through CodeID. Errors 2 and 3 point at IPC records 7 and 8
    ''' through ObjectID. Errors 6 and 7 are line-rule errors on either side of profile 3's ToDate.
    ''' </summary>
    Private Const Data As String = _
        "<ErrorProfiles>" & _
        "<ErrorProfile ID='1' Name='Code and IPC' ProcSetID='0' ServerEventCode='true' IPC='true'/>" & _
        "<ErrorProfile ID='2' Name='Order IPC since March' ProcSetID='1' UseFromDate='true' FromDate='2024-03-01T00:00:00' IPC='true'/>" & _
        "<ErrorProfile ID='3' Name='Line rules until March' UseToDate='true' ToDate='2024-03-01T00:00:00' LineRule='true'/>" & _
        "</ErrorProfiles><ErrorLog>" & _
        "<Error ID='1' TypeID='8' Kind='ServerEventCode' TypeDescription='Server event code' Description='Null reference' Date='2024-03-04T11:00:00' ProcSetID='1' ProcName='Order' ItemName='Send invoice' CodeID='5' ProcInstID='11'/>" & _
        "<Error ID='2' TypeID='20' Kind='IPC' Date='2024-03-05T09:00:00' ProcSetID='1' ProcInstID='12' ObjectID='7'/>" & _
        "<Error ID='3' TypeID='21' Kind='IPC' Date='2024-03-06T09:00:00' ProcSetID='1' ProcInstID='13' ObjectID='8'/>" & _
        "<Error ID='4' TypeID='20' Kind='IPC' Date='2024-02-01T09:00:00' ProcSetID='1' ObjectID='9'/>" & _
        "<Error ID='5' TypeID='20' Kind='IPC' Date='2024-03-07T09:00:00' ProcSetID='2'/>" & _
        "<Error ID='6' TypeID='1' Kind='LineRule' Date='2024-02-10T09:00:00'/>" & _
        "<Error ID='7' TypeID='1' Kind='LineRule' Date='2024-03-10T09:00:00'/>" & _
        "</ErrorLog>" & _
        "<CodeItems><CodeItem ID='5' Name='Send invoice' Type='2'>Invoice.Send()</CodeItem></CodeItems>" & _
        "<IPCErrors><IPCError ID='7' Server='billing' Port='5252' ConnectionString='' Process='Billing\Invoice'/></IPCErrors>" & _
        "<IPCReturnErrors><IPCReturnError ID='8' Server='sales' Port='5253'/></IPCReturnErrors>" & _
        "<DestQueues><DestQueue ID='1' Name='Managers' Root='Order' Data='DEMO\Managers' Interval='60'/></DestQueues>" & _
        "<StringTables><StringTable Folder='Sales'><Entry Name='Approver' Value='DEMO\Anna'/><Entry Name='Currency' Value='EUR'/></StringTable></StringTables>"

    ''' <summary>
    ''' Projects a log to its error IDs in enumeration order, so an assertion checks the order as
    ''' well as which errors are present.
    ''' </summary>
    Private Shared Function IDs(ByVal Log As ErrorLog) As Long()
        Return Log.Cast(Of ErrorLogItem)().Select(Function(e) e.ID).ToArray()
    End Function

    ''' <summary>
    ''' Answers Nothing instead of throwing when no profile has the ID, and the delete steps below
    ''' rely on that to see that a profile is gone.
    ''' </summary>
    Private Shared Function Profile(ByVal Manager As K2Manager, ByVal ID As Long) As ErrorProfile
        Return Manager.GetErrorProfiles().Cast(Of ErrorProfile)().FirstOrDefault(Function(p) p.ID = ID)
    End Function

    <Fact>
    Public Sub ErrorProfilesAreCreatedUpdatedAndDeleted()
        Dim manager As K2Manager = LogOn(Data)
        ' The profile list is checked after a binary round trip, so the returned collection must
        ' stay serializable; the count of 3 comes straight from the data.
        Assert.Equal(3, K2ManagerProcessTests.RoundTrip(manager.GetErrorProfiles()).Count)

        ' The ID 99 in the initializer is not kept: CreateErrorProfile answers 4 and writes that
        ' ID back into the same object, as the next two lines assert.
        Dim created As New ErrorProfile With {.ID = 99, .Name = "Late", .ProcessSetID = 1, .ProcessSetName = "Sales\Order", .UseToDate = True, .ToDate = #4/1/2024#, .UseIPCErrors = True}
        Assert.Equal(4L, manager.CreateErrorProfile(created))
        Assert.Equal(4L, created.ID)
        Dim stored As ErrorProfile = Profile(manager, 4)
        Assert.Equal("Sales\Order", stored.ProcessSetName)
        Assert.Equal(#4/1/2024#, stored.ToDate)
        ' Only the flags set in the initializer come back True; the unset from-date and line-rule
        ' flags stay False after storing.
        Assert.True(stored.UseToDate AndAlso stored.UseIPCErrors AndAlso Not stored.UseFromDate AndAlso Not stored.UseLineRuleErrors)

        created.Name = "Late lines"
        created.UseLineRuleErrors = True
        ' The update finds the stored profile by the ID that creation wrote back, so it changes
        ' profile 4 in place instead of adding one.
        Assert.True(manager.UpdateErrorProfile(created))
        stored = Profile(manager, 4)
        Assert.Equal("Late lines", stored.Name)
        Assert.True(stored.UseLineRuleErrors)

        ' The first delete answers True and the second False, and updating the deleted profile
        ' also answers False instead of throwing.
        Assert.True(manager.DeleteErrorProfile(4))
        Assert.Null(Profile(manager, 4))
        Assert.False(manager.DeleteErrorProfile(4))
        Assert.False(manager.UpdateErrorProfile(created))
    End Sub

    <Fact>
    Public Sub ErrorLogItemsLoadTheirCodeAndIPCDetails()
        Dim manager As K2Manager = LogOn(Data)
        ' Profile 1 takes server-event and IPC errors from any process set (ProcSetID 0) with no
        ' date limit, so errors 1 to 5 come back in ID order and the line-rule errors 6 and 7 are
        ' left out.
        Dim log As ErrorLog = manager.GetErrorLogs(1)
        Assert.Equal(New Long() {1, 2, 3, 4, 5}, IDs(log))

        Dim codeError As ErrorLogItem = log.Item(0)
        Assert.Equal("Server event code", codeError.TypeDescription)
        ' ErrorDate is read from the Date attribute and ProcInstID from the same error element.
        Assert.Equal(#3/4/2024 11:00:00 AM#, codeError.ErrorDate)
        Assert.Equal(11L, codeError.ProcInstID)
        ' LoadCodeItem looks up the error's CodeID (5) among the code items and fills Code with
        ' the element text and its Type attribute.
        codeError.LoadCodeItem(manager)
        Assert.Equal("Invoice.Send()", codeError.Code.CodeText)
        Assert.Equal(2, codeError.Code.CodeType)

        Dim sendError As ErrorLogItem = log.Item(1)
        Assert.Equal(7L, sendError.ObjectID)
        ' Error 2's ObjectID of 7 is the key of the IPC send record, and server and process are
        ' read from that record.
        sendError.LoadIPCErrorDetails(manager)
        Assert.Equal("billing", sendError.IPCErrorDetails.Server)
        Assert.Equal("Billing\Invoice", sendError.IPCErrorDetails.Process)

        Dim returnError As ErrorLogItem = log.Item(2)
        ' Error 3 has TypeID 21, and its ObjectID of 8 finds the record among the IPC return
        ' errors instead.
        returnError.LoadIPCReturnErrorDetails(manager)
        Assert.Equal(5253, returnError.IPCReturnErrorDetails.Port)
        ' After loading, the code and IPC detail objects travel with the whole log through a
        ' binary round trip, so they must be serializable along with it.
        Dim copy As ErrorLog = K2ManagerProcessTests.RoundTrip(log)
        Assert.Equal("Invoice.Send()|billing|5253", String.Join("|", copy.Item(0).Code.CodeText, copy.Item(1).IPCErrorDetails.Server, copy.Item(2).IPCReturnErrorDetails.Port))

        ' The same records can also be fetched straight from the manager by their IDs, without
        ' going through a log item.
        Assert.Equal("Send invoice", manager.GetCodeItem(5).CodeName)
        Assert.Equal(5252, manager.GetIPCErrorDetails(7).Port)
        Assert.Equal("sales", manager.GetIPCReturnErrorDetails(8).Server)
        ' An unknown code ID throws, and the message names the ID that was asked for.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() manager.GetCodeItem(6))
        Assert.Contains("code item 6", ex.Message)
    End Sub

    ' The web methods come as separate requests, each on a new K2Manager, in one session.
    <Fact>
    Public Sub ErrorLogsWebMethodUsesTheLogOnOfAnEarlierRequest()
        ' Only the data is written here; no manager is logged on until the first simulated
        ' request.
        WriteData(Data)
        ' A single in-process session container is shared by both requests, so whatever the first
        ' request's Login keeps in the session is seen by the second.
        Dim session As New Web.SessionState.HttpSessionStateContainer("s", New Web.SessionState.SessionStateItemCollection(), Nothing, 20, True, Web.HttpCookieMode.UseCookies, Web.SessionState.SessionStateMode.InProc, False)
        ' Each call sets a fresh HttpContext for the service URL and attaches the same session to
        ' it, as a new request in one session would do.
        Dim request As Action = Sub()
                                    Web.HttpContext.Current = New Web.HttpContext(New Web.HttpRequest("", "http://localhost/K2Manager.asmx", ""), New Web.HttpResponse(IO.TextWriter.Null))
                                    Web.SessionState.SessionStateUtility.AddHttpSessionStateToContext(Web.HttpContext.Current, session)
                                End Sub
        Dim log As ErrorLog
        Try
            request()
            Assert.True(New K2Manager().Login(ServerName, ServerPort))
            request()
            ' This second manager never calls Login, so GetErrorLogs can succeed only through the
            ' log-on kept in the session.
            log = New K2Manager().GetErrorLogs(1)
        Finally
            ' Clearing the shared HttpContext stops the simulated request from leaking into other
            ' tests, even when an assertion above fails.
            Web.HttpContext.Current = Nothing
        End Try
        Assert.Equal(New Long() {1, 2, 3, 4, 5}, IDs(log))
        ' The answer goes back as XML.
        Dim xml As New IO.StringWriter
        ' The log must also pass through XmlSerializer; error 1's Description attribute comes out
        ' as a Description element.
        Call New Xml.Serialization.XmlSerializer(GetType(ErrorLog)).Serialize(xml, log)
        Assert.Contains("<Description>Null reference</Description>", xml.ToString())
    End Sub

    ' Kind flags, the process set (0: any) and the dates each profile uses; an unknown profile fails.
    <Fact>
    Public Sub ProfileFiltersSelectTheErrors()
        Dim manager As K2Manager = LogOn(Data)
        ' Profile 2 takes only IPC errors of process set 1 from its FromDate on. Error 4 falls
        ' before that date, error 5 belongs to set 2 and error 1 is a server event error, which
        ' leaves errors 2 and 3.
        Assert.Equal(New Long() {2, 3}, IDs(manager.GetErrorLogs(2)))
        ' Profile 3 takes line-rule errors up to its ToDate from any set, so error 6 before the
        ' date is kept and error 7 after it is dropped.
        Assert.Equal(New Long() {6}, IDs(manager.GetErrorLogs(3)))
        ' Asking for a profile ID that does not exist throws instead of returning an empty log.
        Assert.ThrowsAny(Of Exception)(Sub() manager.GetErrorLogs(9))
    End Sub

    ' ObjectID, the key of the IPC details, comes only from version 2: before it no lookup is made.
    <Fact>
    Public Sub ObjectIDComesFromVersionTwo()
        ' At client version 2 the first error of profile 2, which is error 2, carries ObjectID 7.
        Dim sendError As ErrorLogItem = LogOn(Data, ClientVersion:=2).GetErrorLogs(2).Item(0)
        Assert.Equal(7L, sendError.ObjectID)

        Dim manager As K2Manager = LogOn(Data, ClientVersion:=1)
        sendError = manager.GetErrorLogs(2).Item(0)
        ' At version 1 ObjectID stays 0, and loading the details then leaves IPCErrorDetails as
        ' Nothing.
        Assert.Equal(0L, sendError.ObjectID)
        sendError.LoadIPCErrorDetails(manager)
        Assert.Null(sendError.IPCErrorDetails)
    End Sub

    <Fact>
    Public Sub RepairedErrorsLeaveTheLogAndFailedRepairsAnswerFalse()
        Dim manager As K2Manager = LogOn(Data)
        ' Each refused call pairs an error with data that does not match it. Error 1 belongs to
        ' instance 11, not 12; error 42 is not in the log; error 1 is not an IPC send error; error
        ' 2 is a send error, not a return error.
        Assert.False(manager.RepairError(1, 12, "Invoice.Resend()"))
        Assert.False(manager.RepairError(42, "Invoice.Resend()"))
        Assert.False(manager.RepairIPCError(1, "billing2", 5252, "", "Billing\Invoice"))
        Assert.False(manager.RepairIPCReturnError(2, "sales2", 5253))
        ' The refused repairs leave the log unchanged.
        Assert.Equal(New Long() {1, 2, 3, 4, 5}, IDs(manager.GetErrorLogs(1)))

        ' Repairing error 1 with its own instance 11 rewrites the text of code item 5, which
        ' GetCodeItem then shows.
        Assert.True(manager.RepairError(1, 11, "Invoice.Resend()"))
        Assert.Equal("Invoice.Resend()", manager.GetCodeItem(5).CodeText)
        ' Repairing error 2 overwrites all four fields of IPC record 7.
        Assert.True(manager.RepairIPCError(2, "billing2", 5300, "Secure=1", "Billing\Invoice2"))
        Dim details As IPCErrorDetails = manager.GetIPCErrorDetails(7)
        Assert.Equal("billing2|5300|Secure=1|Billing\Invoice2", String.Join("|", details.Server, details.Port, details.ConnectionString, details.Process))
        Assert.True(manager.RepairIPCReturnError(3, "sales2", 5254))
        Assert.Equal("sales2", manager.GetIPCReturnErrorDetails(8).Server)
        ' Error 5 has no CodeID or ObjectID and is still repaired with an empty code through the
        ' two-argument overload.
        Assert.True(manager.RepairError(5, ""))
        ' Errors 1, 2, 3 and 5 were repaired and leave the log, so only the never-repaired error 4
        ' remains under profile 1.
        Assert.Equal(New Long() {4}, IDs(manager.GetErrorLogs(1)))
    End Sub

    <Fact>
    Public Sub DestQueuesTakeANewIntervalAndRefresh()
        Dim manager As K2Manager = LogOn(Data)
        Dim queue As DestQueue = manager.GetDestQueues().Item(0)
        ' The queue's Name, Root, Data and Interval attributes map one to one onto the properties.
        Assert.Equal("Managers|Order|DEMO\Managers|60", String.Join("|", queue.Name, queue.Root, queue.Data, queue.Interval))

        ' The new interval shows in the next list. Queue ID 2 does not exist, and both calls on it
        ' throw instead of answering False.
        Assert.True(manager.UpdateDestQueue(1, 120))
        Assert.Equal(120, manager.GetDestQueues().Item(0).Interval)
        Assert.True(manager.RefreshDestQueue(1))
        Assert.ThrowsAny(Of Exception)(Sub() manager.UpdateDestQueue(2, 30))
        Assert.ThrowsAny(Of Exception)(Sub() manager.RefreshDestQueue(2))
    End Sub

    ' Changes wait until UpdateStringTable sends them together; with none waiting it answers False.
    <Fact>
    Public Sub StringTableChangesAreSentInOneBatch()
        Dim manager As K2Manager = LogOn(Data)
        ' The folder passed in comes back as PrimaryFolder, and the entries are listed in the
        ' order they appear in the data.
        Dim table As StringTable = manager.GetStringTable("Sales")
        Assert.Equal("Sales", table.PrimaryFolder)
        Assert.Equal("Approver=DEMO\Anna;Currency=EUR", Entries(table))

        ' These four changes are only queued. The reread below still shows the original entries,
        ' and the HR add targets a folder that is not in the data.
        manager.AddStringTableEntry("Sales", "Region", "North")
        manager.EditStringTableEntry("Sales", "Approver", "Manager", "DEMO\Ben")
        manager.DeleteStringTableEntry("Sales", "Currency")
        manager.AddStringTableEntry("HR", "Approver", "DEMO\Carla")
        Assert.Equal("Approver=DEMO\Anna;Currency=EUR", Entries(manager.GetStringTable("Sales")))

        ' One call applies the whole queue: Region is added, Approver is renamed to Manager with a
        ' new value, Currency is deleted and the HR folder gets its entry.
        Assert.True(manager.UpdateStringTable())
        Assert.Equal("Manager=DEMO\Ben;Region=North", Entries(manager.GetStringTable("Sales")))
        Assert.Equal("Approver=DEMO\Carla", Entries(manager.GetStringTable("HR")))
        ' A folder with no entries gives an empty table instead of an exception.
        Assert.Equal(0, manager.GetStringTable("Finance").Count)
        ' The queue was emptied by the previous send, so there is nothing left to send.
        Assert.False(manager.UpdateStringTable())

        ' A refused batch is not sent again: the next change goes through on its own.
        manager.EditStringTableEntry("Sales", "NoSuch", "X", "Y")
        ' An edit of an entry that does not exist makes the send throw, and the Sales table stays
        ' as it was.
        Assert.ThrowsAny(Of Exception)(Function() manager.UpdateStringTable())
        Assert.Equal("Manager=DEMO\Ben;Region=North", Entries(manager.GetStringTable("Sales")))
        manager.DeleteStringTableEntry("Sales", "Region")
        ' Only the delete is sent here; the failed edit is not replayed with it.
        Assert.True(manager.UpdateStringTable())
        Assert.Equal("Manager=DEMO\Ben", Entries(manager.GetStringTable("Sales")))
    End Sub

    ''' <summary>
    ''' Joins Name=Value pairs with semicolons in table order, so a whole table can be compared as
    ''' one string.
    ''' </summary>
    Private Shared Function Entries(ByVal Table As StringTable) As String
        Return String.Join(";", Table.Cast(Of StringTableEntry)().Select(Function(e) e.Name & "=" & e.Value))
    End Function
End Class
