Imports SourceCode.K2Mng
Imports WorkflowServer
Imports Xunit

' The process catalogue, process instances and activities through K2Manager.
Public Class K2ManagerProcessTests
    ''' <summary>
    ''' Data with two primary folders and a Claims folder nested in Finance, plus three process
    ''' sets. Expense has versions 1 and 2 with 2 as the default, Travel has one default version and
    ''' Notify has none. Only instance 1 carries an activity record.
    ''' </summary>
    Private Const State As String = _
        "<ProcessFolders><Folder Name='Finance' Primary='true'><Folder Name='Claims'/></Folder><Folder Name='CustomActions' Primary='true'/></ProcessFolders>" & _
        "<ProcSets><ProcSet ID='1' Name='Expense' Description='Expense claims' Folder='Finance'/><ProcSet ID='2' Name='Travel' Folder='Finance\Claims'/>" & _
        "<ProcSet ID='3' Name='Notify' Folder='CustomActions'/></ProcSets>" & _
        "<Processes><Process ID='1' ProcSetID='1' Version='1' Date='2024-01-10T09:00:00' ExportUser='DEMO\Administrator'>" & _
        "<Activity ID='1' Name='Submit'/><Activity ID='2' Name='Approve' Description='Manager approval' Priority='2' ExpectedDuration='60'/></Process>" & _
        "<Process ID='2' ProcSetID='1' Version='2' Date='2024-02-01T09:00:00' Default='true'/><Process ID='3' ProcSetID='2' Version='1' Default='true'/></Processes>" & _
        "<ProcSetPermissions><Permission ProcSetID='1' UserName='DEMO\Anna' Admin='true' Start='true' ServerEvent='true'/>" & _
        "<Permission ProcSetID='1' GroupName='DEMO\Finance' View='true'/><Permission ProcSetID='2' UserName='DEMO\Ben' Start='true'/></ProcSetPermissions>" & _
        "<Instances><Instance ID='1' ProcID='1' Folio='EXP-1' Status='1' Originator='DEMO\Anna' StartDate='2024-01-15T10:00:00'>" & _
        "<Activity ID='1' Name='Approve' Status='Active' StartDate='2024-01-15T10:00:00'/></Instance>" & _
        "<Instance ID='2' ProcID='2' Folio='EXP-2' Status='2' Originator='DEMO\Ben' StartDate='2024-02-05T10:00:00'/>" & _
        "<Instance ID='3' ProcID='3' Folio='TRV-1' Status='1' Originator='DEMO\Anna' StartDate='2024-03-01T10:00:00'/></Instances>"

    ''' <summary>
    ''' Reads the named property from each item late-bound through CallByName and joins the values
    ''' with commas, so a misspelled property name fails only when the test runs.
    ''' </summary>
    Private Shared Function Names(ByVal List As IEnumerable, ByVal Name As String) As String
        Return String.Join(",", List.Cast(Of Object)().Select(Function(o) CStr(CallByName(o, Name, CallType.Get))))
    End Function

    ' A binary round trip, as out-of-process session state or remoting makes of a serializable result.
    Friend Shared Function RoundTrip(Of T)(ByVal Value As T) As T
        Dim stream As New IO.MemoryStream
        Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        formatter.Serialize(stream, Value)
        ' Serialize leaves the stream at its end, so it must be rewound or Deserialize would find
        ' nothing to read.
        stream.Position = 0
        ' DirectCast throws if the graph comes back as another type.
        Return DirectCast(formatter.Deserialize(stream), T)
    End Function

    <Fact()> Public Sub CatalogueListsFoldersSetsVersionsAndPermissions()
        Dim manager As K2Manager = ServerTestData.LogOn(State)
        Dim folders As ProcessFolders = manager.GetProcessFolders()
        ' Only top-level folders are listed; Claims is reached through Finance's ProcessFolders.
        Assert.Equal("Finance,CustomActions", Names(folders, "FolderName"))
        Assert.True(folders.Item(0).PrimaryFolder)
        Assert.Equal("Expense", Names(folders.Item(0).ProcessSets, "Name"))
        ' FullName joins the nested folder path and the set name with backslashes.
        Assert.Equal("Finance\Claims\Travel", folders.Item(0).ProcessFolders.Item(0).ProcessSets.Item(0).FullName)
        Assert.Equal("Notify", Names(folders.Item(1).ProcessSets, "Name"))
        ' The set list nested in a folder survives a binary round trip.
        Assert.Equal("Expense", Names(RoundTrip(folders).Item(0).ProcessSets, "Name"))

        ' A set's ProcID is its default version.
        Dim sets As ProcessSets = manager.GetProcSets()
        Assert.Equal("Finance\Expense,Finance\Claims\Travel,CustomActions\Notify", Names(sets, "FullName"))
        Dim expense As ProcessSet = sets.Item(0)
        Assert.Equal("Finance", expense.Folder)
        ' Expense's ProcID is 2 because version 2 is its default; Notify has no default and gives
        ' 0.
        Assert.Equal(2, expense.ProcID)
        Assert.Equal(0, sets.Item(2).ProcID)
        Dim versions As Processes = manager.GetProcessVersions(1)
        Assert.Equal("1,2", Names(versions, "VersionNumber"))
        Assert.Equal("False,True", Names(versions, "DefaultVersion"))
        ' VersionDate is read from version 2's Date attribute.
        Assert.Equal(New DateTime(2024, 2, 1, 9, 0, 0), versions.Item(1).VersionDate)

        ' Late-bound loads on the manager; a set with no default version loads none.
        expense.LoadProcessVersions(manager)
        ' The set's version list holds both of its versions.
        Assert.Equal(2, expense.Processes.Count)
        sets.Item(2).LoadProcessVersions(manager)
        Assert.Equal(0, sets.Item(2).Processes.Count)
        ' The set's instances span its versions: instance 1 runs on version 1 and instance 2 on
        ' version 2. The originator filter then keeps only instance 2.
        expense.LoadInstances(manager)
        Assert.Equal("1,2", Names(expense.Instances, "ID"))
        expense.LoadInstances(manager, OriginatorFilter:="DEMO\Ben")
        Assert.Equal("2", Names(expense.Instances, "ID"))
        ' Loading through a single version gives only that version's instance 1.
        versions.Item(0).LoadInstances(manager)
        Assert.Equal("EXP-1", Names(versions.Item(0).Instances, "Folio"))
        expense.LoadUserPermissions(manager)
        expense.LoadGroupPermissions(manager)
        Assert.Equal("DEMO\Anna", expense.UserPermissions.Item(0).UserName)
        Assert.Equal("Finance\Expense", expense.UserPermissions.Item(0).ProcessFullName)
        ' The first user permission has Admin set and no View attribute, so View reads False.
        Assert.True(expense.UserPermissions.Item(0).Admin And Not expense.UserPermissions.Item(0).View)
        Assert.Equal("DEMO\Finance", Names(expense.GroupPermissions, "GroupName"))
        Assert.Equal("DEMO\Ben", Names(manager.GetProcessUserPermissions(2), "UserName"))
        ' Travel has a user permission but no group permission, and it gets an empty collection
        ' rather than Nothing.
        Assert.Equal(0, manager.GetProcessGroupPermissions(2).Count)

        ' The new default shows in the next lists; an unknown set or another set's version is refused.
        Assert.True(manager.SetDefaultProcess("Finance\Expense", 1))
        Assert.Equal("True,False", Names(manager.GetProcessVersions(1), "DefaultVersion"))
        Assert.Equal(1, manager.GetProcSets().Item(0).ProcID)
        ' Expense has no version 3 and there is no Missing set, so both calls answer False and the
        ' default stays on version 1.
        Assert.False(manager.SetDefaultProcess("Finance\Expense", 3))
        Assert.False(manager.SetDefaultProcess("Finance\Missing", 1))
        Assert.Equal("True,False", Names(manager.GetProcessVersions(1), "DefaultVersion"))
    End Sub

    <Fact()> Public Sub ServerEventAndProcSetFullNameComeFromVersionTwo()
        Dim manager As K2Manager = ServerTestData.LogOn(State, ClientVersion:=1)
        ' The data is the same at both versions, but at version 1 ServerEvent reads False and
        ' ProcSetFullName stays Nothing.
        Assert.False(manager.GetProcessUserPermissions(1).Item(0).ServerEvent)
        Assert.Null(manager.GetProcessInstances().Item(0).ProcSetFullName)
        manager = ServerTestData.LogOn(State, ClientVersion:=2)
        Assert.True(manager.GetProcessUserPermissions(1).Item(0).ServerEvent)
        ' Each instance's full name comes from its version's set: instances 1 and 2 are Expense
        ' and instance 3 is Travel.
        Assert.Equal("Finance\Expense,Finance\Expense,Finance\Claims\Travel", Names(manager.GetProcessInstances(), "ProcSetFullName"))
    End Sub

    <Fact()> Public Sub InstancesListWithEachFilter()
        Dim manager As K2Manager = ServerTestData.LogOn(State)
        Dim first As ProcessInstance = manager.GetProcessInstances().Item(0)
        Assert.Equal(3, manager.GetProcessInstances().Count)
        ' Status comes back as the number from the data.
        Assert.Equal("EXP-1|1|DEMO\Anna", first.Folio & "|" & first.Status & "|" & first.Originator)
        Assert.Equal(New DateTime(2024, 1, 15, 10, 0, 0), first.StartDate)
        Assert.Equal("1", Names(manager.GetProcessInstances(1), "ID"))
        ' The folio match ignores case, since "exp-2" finds EXP-2.
        Assert.Equal("2", Names(manager.GetProcessInstances(2, "exp-2"), "ID"))
        ' Both arguments must match, so a second argument naming another instance's folio gives
        ' nothing.
        Assert.Equal(0, manager.GetProcessInstances(2, "EXP-1").Count)
        ' With only a string, the lookup is by folio.
        Assert.Equal("3", Names(manager.GetProcessInstances("TRV-1"), "ID"))

        ' Listing by set ID gathers the instances of every version of set 1.
        Assert.Equal("1,2", Names(manager.GetProcessInstancesProcSet(1), "ID"))
        Assert.Equal("1", Names(manager.GetProcessInstancesProcSet(1, "EXP-1"), "ID"))
        Assert.Equal("2", Names(manager.GetProcessInstancesProcSet(1, Originator:="DEMO\Ben"), "ID"))
        ' FromDate and ToDate compare against StartDate and split set 1's instances: instance 2
        ' started after the given day and instance 1 before it.
        Assert.Equal("2", Names(manager.GetProcessInstancesProcSet(1, FromDate:="2024-02-01"), "ID"))
        Assert.Equal("1", Names(manager.GetProcessInstancesProcSet(1, ToDate:="2024-02-01"), "ID"))

        Assert.Equal("1,2,3", Names(manager.GetProcessInstancesAll(), "ID"))
        Assert.Equal("3", Names(manager.GetProcessInstancesAll("Finance\Claims\Travel"), "ID"))
        Assert.Equal("1,3", Names(manager.GetProcessInstancesAll(Originator:="DEMO\Anna"), "ID"))
        ' The first argument is left out, so only folio and originator filter here.
        Assert.Equal("3", Names(manager.GetProcessInstancesAll(, "TRV-1", "DEMO\Anna"), "ID"))
        Assert.Equal("2", Names(manager.GetProcessInstancesAll(FromDate:="2024-02-01", ToDate:="2024-02-28"), "ID"))
        ' A set name and the folio of an instance from another set together match nothing.
        Assert.Equal(0, manager.GetProcessInstancesAll("Finance\Expense", "TRV-1").Count)
    End Sub

    <Fact()> Public Sub StopStartAndDeleteShowInTheNextList()
        Dim manager As K2Manager = ServerTestData.LogOn(State)
        ' Stopping instance 1 sets its Status to 2, and stopping it again answers False.
        Assert.True(manager.StopProcessInstances(1))
        Assert.Equal("2,2,1", Names(manager.GetProcessInstances(), "Status"))
        Assert.False(manager.StopProcessInstances(1))
        Assert.True(manager.StartProcessInstances(1))
        Assert.True(manager.StartProcessInstances(2))
        ' Instance 2 was stopped in the data and starts, while instance 3 is already running and
        ' is refused.
        Assert.False(manager.StartProcessInstances(3))
        Assert.Equal("1,1,1", Names(manager.GetProcessInstances(), "Status"))
        Assert.True(manager.DeleteProcessInstances(2, True))
        Assert.Equal("1,3", Names(manager.GetProcessInstances(), "ID"))
        ' Deleting instance 2 a second time answers False, whatever the flag.
        Assert.False(manager.DeleteProcessInstances(2, False))
        ' An unknown instance answers False instead of throwing.
        Assert.False(manager.StopProcessInstances(99))
    End Sub

    <Fact()> Public Sub ActivitiesListAndGotoActivity()
        Dim manager As K2Manager = ServerTestData.LogOn(State)
        Dim activities As Activities = manager.GetProcInstActivities(1)
        ' The activities come from process 1's definition, not from the instance's single activity
        ' record.
        Assert.Equal("Submit,Approve", Names(activities, "Name"))
        Assert.Equal("Submit,Approve", Names(RoundTrip(activities), "Name"))
        ' ProcID is the process that defines the activity, and Priority and ExpectedDuration come
        ' from its attributes.
        Assert.Equal("2|1|Manager approval|2|60", activities.Item(1).ID & "|" & activities.Item(1).ProcID & "|" & activities.Item(1).Description & "|" & activities.Item(1).Priority & "|" & activities.Item(1).ExpectedDuration)
        ' Instance 2 runs on process 2, which defines no activities, so the list is empty.
        Assert.Equal(0, manager.GetProcInstActivities(2).Count)

        ' The current activity expires and the named one becomes active; unknown names or instances are refused.
        Assert.True(manager.GotoActivity(1, "Submit"))
        ' The saved state is read back through ServerHost.Load instead of through the manager, so
        ' this checks what GotoActivity actually wrote.
        Dim instance As Xml.XmlElement = DirectCast(ServerHost.Load().Data.SelectSingleNode("Instances/Instance[@ID='1']"), Xml.XmlElement)
        Assert.Equal("Approve:Expired,Submit:Active", String.Join(",", instance.SelectNodes("Activity").Cast(Of Xml.XmlElement)().Select(Function(a) a.GetAttribute("Name") & ":" & a.GetAttribute("Status"))))
        Assert.False(manager.GotoActivity(1, "Pay"))
        Assert.False(manager.GotoActivity(99, "Submit"))
        Assert.Equal(2, instance.SelectNodes("Activity").Count)
    End Sub
End Class
