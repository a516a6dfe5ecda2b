' Holds an in-memory model of process folders, process sets, process versions, their instances and
' per-user or per-group permissions, plus a typed collection wrapper for each. Each model class
' reads itself from an ArchiveX stream in a fixed field order. Each collection Load reads an Int32
' count followed by that many items, so writer and reader must agree exactly on order and widths.
' ProcessFolder.Load recurses through nested folders before reading its process sets, while
' ProcessSet and Process can refresh versions, instances and permissions from a manager object
' passed as Object and bound at run time. Some fields exist only when the archive's Version is 2
' or more, and failures are rethrown as plain Exceptions that carry only the original message.
Imports System
Imports System.Collections
''' <summary>
''' Typed wrapper over an ArrayList of ProcessSet items; it is the set list held by each
''' ProcessFolder and can also be filled straight from an archive.
''' </summary>
<Serializable()> Public Class ProcessSets
    Implements IEnumerable
    ''' <summary>
    ''' Friend so loaders in this assembly can reach the list directly; only ProcessSet objects are
    ''' expected here, since Item casts every element back with DirectCast.
    ''' </summary>
    Friend m_Items As New ArrayList
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator
    End Function
    ''' <summary>
    ''' DirectCast throws InvalidCastException if a non-ProcessSet is in the list, and ArrayList
    ''' throws ArgumentOutOfRangeException for an index outside 0 to Count - 1.
    ''' </summary>
    Public ReadOnly Property Item(ByVal index As Integer) As ProcessSet
        Get
            Return DirectCast(m_Items(index), ProcessSet)
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return m_Items.Count
        End Get
    End Property
    Public Function Add(ByVal oProcessSet As ProcessSet)
        m_Items.Add(oProcessSet)
    End Function

    ''' <summary>
    ''' Reads a count, then that many ProcessSet records, appending them after any items already in
    ''' the list rather than replacing them.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Dim i As Long
        Dim nCount As Long = 0

        Try
            'Load items
            nCount = ar.GetInt32()
            ' With a count of 0 or less the loop body never runs, so nothing is added; a count of
            ' 3 reads three consecutive ProcessSet records.
            For i = 1 To nCount
                Dim a As New ProcessSet
                a.Load(ar)
                Me.Add(a)
            Next
        Catch ex As Exception
            ' Rethrowing as a new Exception keeps the message but drops the original exception
            ' type and stack trace, so callers can only catch System.Exception here.
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

End Class
''' <summary>
''' One permission entry linking a process set to a user or group name, with one flag for each
''' right: admin, start, view, view part and server event.
''' </summary>
<Serializable()> Public Class ProcSetPermissions
    Private m_ProcSetID As Long
    Private m_ProcessName As String
    Private m_ProcessFullName As String
    Private m_UserName As String
    Private m_GroupName As String
    Private m_Admin As Boolean = False
    Private m_Start As Boolean = False
    Private m_View As Boolean = False
    Private m_ViewPart As Boolean = False
    ''' <summary>
    ''' Present only in archives of Version 2 or later; when an older archive is loaded it keeps its
    ''' initial value of False.
    ''' </summary>
    Private m_ServerEvent As Boolean = False
    Public Property ProcSetID() As Long
        Get
            ProcSetID = m_ProcSetID
        End Get

        Set(ByVal Value As Long)
            m_ProcSetID = Value
        End Set
    End Property
    Public Property ProcessName() As String
        Get
            Return m_ProcessName
        End Get
        Set(ByVal Value As String)
            m_ProcessName = Value
        End Set
    End Property
    Public Property ProcessFullName() As String
        Get
            Return m_ProcessFullName
        End Get
        Set(ByVal Value As String)
            m_ProcessFullName = Value
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return m_UserName
        End Get
        Set(ByVal Value As String)
            m_UserName = Value
        End Set
    End Property
    Public Property GroupName() As String
        Get
            Return m_GroupName
        End Get
        Set(ByVal Value As String)
            m_GroupName = Value
        End Set
    End Property
    Public Property Admin() As Boolean
        Get
            Return m_Admin
        End Get
        Set(ByVal Value As Boolean)
            m_Admin = Value
        End Set
    End Property
    Public Property Start() As Boolean
        Get
            Return m_Start
        End Get
        Set(ByVal Value As Boolean)
            m_Start = Value
        End Set
    End Property
    Public Property View() As Boolean
        Get
            Return m_View
        End Get
        Set(ByVal Value As Boolean)
            m_View = Value
        End Set
    End Property
    Public Property ViewPart() As Boolean
        Get
            Return m_ViewPart
        End Get
        Set(ByVal Value As Boolean)
            m_ViewPart = Value
        End Set
    End Property
    Public Property ServerEvent() As Boolean
        Get
            Return m_ServerEvent
        End Get
        Set(ByVal Value As Boolean)
            m_ServerEvent = Value
        End Set
    End Property
    ''' <summary>
    ''' Writes fields in exactly the order Load reads them; changing one side without the other
    ''' shifts every later field in the stream.
    ''' </summary>
    Friend Sub Save(ByVal ar As ArchiveX)
        Try
            ar.AddInt32(m_ProcSetID)
            ar.AddString(m_ProcessName)
            ar.AddString(m_ProcessFullName)
            ar.AddString(m_UserName)
            ar.AddString(m_GroupName)
            ar.AddBool(m_Admin)
            ar.AddBool(m_Start)
            ar.AddBool(m_View)
            ar.AddBool(m_ViewPart)

            ' This gate must match the one in Load, or a stream would be read one Boolean short or
            ' long; Version 1 writes nine fields and Version 2 writes ten.
            If CInt(ar.Version) >= 2 Then
                ar.AddBool(m_ServerEvent)
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the existing instance field by field; if a read fails partway, earlier fields already
    ''' hold new values while later ones keep their old ones.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Try
            m_ProcSetID = ar.GetInt32()
            m_ProcessName = ar.GetString()
            m_ProcessFullName = ar.GetString()
            m_UserName = ar.GetString()
            m_GroupName = ar.GetString()
            m_Admin = ar.GetBool()
            m_Start = ar.GetBool()
            m_View = ar.GetBool()
            m_ViewPart = ar.GetBool()

            If CInt(ar.Version) >= 2 Then
                m_ServerEvent = ar.GetBool()
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
End Class
''' <summary>
''' Typed list of ProcSetPermissions entries; a ProcessSet keeps one instance for user entries and a
''' separate one for group entries.
''' </summary>
<Serializable()> Public Class Permissions
    Implements IEnumerable
    Friend m_Items As New ArrayList
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator
    End Function
    Public ReadOnly Property Item(ByVal index As Integer) As ProcSetPermissions
        Get
            Return DirectCast(m_Items(index), ProcSetPermissions)
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return m_Items.Count
        End Get
    End Property
    Public Function Add(ByVal oProcSetPermissions As ProcSetPermissions)
        m_Items.Add(oProcSetPermissions)
    End Function

    ''' <summary>
    ''' Same count-then-items layout as the other collection loaders; each entry is read by
    ''' ProcSetPermissions.Load, so the archive Version also decides whether each entry carries the
    ''' server event flag.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Dim i As Long
        Dim nCount As Long = 0

        Try
            'Load items
            nCount = ar.GetInt32()
            For i = 1 To nCount
                Dim a As New ProcSetPermissions
                a.Load(ar)
                Me.Add(a)
            Next
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
End Class
''' <summary>
''' List of Process objects, one per version of a process set.
''' </summary>
<Serializable()> Public Class Processes
    Implements IEnumerable
    Friend m_Items As New ArrayList
    ''' <summary>
    ''' Friend constructor, so only code in this assembly can create the collection; outside callers
    ''' reach it through ProcessSet.Processes.
    ''' </summary>
    Friend Sub New()


    End Sub
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator
    End Function
    Public ReadOnly Property Item(ByVal index As Integer) As Process
        Get
            Return DirectCast(m_Items(index), Process)
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return m_Items.Count
        End Get
    End Property
    Public Function Add(ByVal oProcess As Process)
        m_Items.Add(oProcess)
    End Function

    ''' <summary>
    ''' Appends Process records after a leading Int32 count; an empty count or a failed read leaves
    ''' earlier items in place.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Dim i As Long
        Dim nCount As Long = 0

        Try
            nCount = ar.GetInt32()
            For i = 1 To nCount
                Dim a As New Process
                a.Load(ar)
                Me.Add(a)
            Next
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
End Class
''' <summary>
''' Child folder list of a ProcessFolder, filled as ProcessFolder.Load recurses.
''' </summary>
<Serializable()> Public Class ProcessFolders
    Implements IEnumerable
    Friend m_Items As New ArrayList
    ''' <summary>
    ''' Friend constructor, so outside code obtains this collection only through
    ''' ProcessFolder.ProcessFolders.
    ''' </summary>
    Friend Sub New()

    End Sub
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator
    End Function
    Public ReadOnly Property Item(ByVal index As Integer) As ProcessFolder
        Get
            Return DirectCast(m_Items(index), ProcessFolder)
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return m_Items.Count
        End Get
    End Property
    Public Function Add(ByVal oProcessFolder As ProcessFolder)
        m_Items.Add(oProcessFolder)
    End Function

    ''' <summary>
    ''' Each item is a full ProcessFolder record that contains its own nested folders and sets, so
    ''' one item can consume a whole subtree of the stream.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Dim i As Long
        Dim nCount As Long = 0

        Try
            nCount = ar.GetInt32()
            For i = 1 To nCount
                Dim a As New ProcessFolder
                a.Load(ar)
                Me.Add(a)
            Next
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
End Class


''' <summary>
''' Node of a folder tree holding a name, a primary flag, child folders and the process sets in this
''' folder.
''' </summary>
<Serializable()> Public Class ProcessFolder

    Private m_ProcessFolders As ProcessFolders
    Private m_ProcessSets As ProcessSets
    Private m_FolderName As String
    Private m_PrimaryFolder As Boolean
    ''' <summary>
    ''' Leaves both child collections as Nothing until Load runs or a caller assigns them.
    ''' </summary>
    Public Sub New(ByVal FolderName As String)
        m_FolderName = FolderName
    End Sub
    Public Sub New()

    End Sub
    Public Property ProcessFolders() As ProcessFolders
        Get
            Return m_ProcessFolders
        End Get
        Set(ByVal Value As ProcessFolders)
            m_ProcessFolders = Value
        End Set
    End Property
    Public Property ProcessSets() As ProcessSets
        Get
            Return m_ProcessSets
        End Get
        Set(ByVal Value As ProcessSets)
            m_ProcessSets = Value
        End Set
    End Property
    Public Property FolderName() As String
        Get
            Return m_FolderName
        End Get
        Set(ByVal Value As String)
            m_FolderName = Value
        End Set
    End Property
    Public Property PrimaryFolder() As Boolean
        Get
            Return m_PrimaryFolder
        End Get
        Set(ByVal Value As Boolean)
            m_PrimaryFolder = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads depth-first: name, primary flag, subfolder count and each subfolder in full, then set
    ''' count and sets. Example: a folder with one empty subfolder and two sets reads name, flag, 1,
    ''' then the subfolder as name, flag, 0, 0, then 2 and two set records.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Dim i As Long
        Dim nCount As Long = 0
        Dim ProcessFolders As New ProcessFolders
        Dim ProcessSets As New ProcessSets

        Try
            Me.m_FolderName = ar.GetString()
            Me.m_PrimaryFolder = ar.GetBool()
            ' Fresh empty collections replace any previous children, so reloading a folder does
            ' not mix old and new items; they are assigned only after the name and flag reads, so
            ' a failure there leaves the old children in place.
            Me.m_ProcessFolders = ProcessFolders
            Me.m_ProcessSets = ProcessSets

            'Load items
            nCount = ar.GetInt32()
            ' Recursion goes one call deeper per nesting level of the archive, with no limit in
            ' this code.
            For i = 1 To nCount
                Dim a As New ProcessFolder
                a.Load(ar)
                Me.m_ProcessFolders.Add(a)
            Next

            'Load items
            nCount = ar.GetInt32()
            ' Sets are read only after every subfolder, because each subfolder's records sit
            ' inline before the parent's set count.
            For i = 1 To nCount
                Dim a As New ProcessSet
                a.Load(ar)
                Me.m_ProcessSets.Add(a)
            Next
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
End Class
''' <summary>
''' A named process set with its versions, instances and user and group permissions; the manager
''' calls identify it by m_ProcSetID.
''' </summary>
<Serializable()> Public Class ProcessSet

    Private m_Name As String
    Private m_Description As String
    Private m_Processes As Processes
    Private m_FullName As String
    Private m_Folder As String
    ''' <summary>
    ''' Starts at 0, and LoadInstances skips the manager call while it is 0 or below.
    ''' </summary>
    Private m_ProcSetID As Integer = 0
    ''' <summary>
    ''' Stays Nothing until LoadInstances receives a non-Nothing result; Instances is read-only, so
    ''' that is the only way it is set.
    ''' </summary>
    Private m_Instances As ProcessInstances
    Private m_UserPermissions As Permissions
    Private m_GroupPermissions As Permissions
    Private m_ProcID As Integer

    Public Property ProcSetID() As Integer
        Get
            Return Me.m_ProcSetID
        End Get
        Set(ByVal Value As Integer)
            m_ProcSetID = Value
        End Set
    End Property

    Public Property ProcID() As Integer
        Get
            Return m_ProcID
        End Get
        Set(ByVal Value As Integer)
            m_ProcID = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal Value As String)
            m_Description = Value
        End Set
    End Property
    Public Property Processes() As Processes
        Get
            Return m_Processes
        End Get
        Set(ByVal Value As Processes)
            m_Processes = Value
        End Set
    End Property
    Public Property FullName() As String
        Get
            Return m_FullName
        End Get
        Set(ByVal Value As String)
            m_FullName = Value
        End Set
    End Property
    Public Property Folder() As String
        Get
            Return m_Folder
        End Get
        Set(ByVal Value As String)
            m_Folder = Value
        End Set
    End Property
    Public ReadOnly Property Instances() As ProcessInstances
        Get
            Return m_Instances
        End Get
    End Property
    Public Property UserPermissions() As Permissions
        Get
            Return m_UserPermissions
        End Get
        Set(ByVal Value As Permissions)
            m_UserPermissions = Value
        End Set
    End Property
    Public Property GroupPermissions() As Permissions
        Get
            Return m_GroupPermissions
        End Get
        Set(ByVal Value As Permissions)
            m_GroupPermissions = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs only when m_ProcID is above 0 and keeps the current Processes when the manager returns
    ''' Nothing, so a failed lookup never clears loaded versions.
    ''' </summary>
    Public Sub LoadProcessVersions(ByVal oK2Manager As Object)
        Try
            Dim oProcesses As Processes
            If m_ProcID > 0 Then
                oProcesses = New Processes
                ' The manager is typed Object, so this call is resolved at run time and its result
                ' converted to Processes then; a missing method or a result of another type raises
                ' a run-time error that the Catch rewraps.
                oProcesses = oK2Manager.GetProcessVersions(m_ProcSetID)
                If Not IsNothing(oProcesses) Then
                    m_Processes = oProcesses
                End If
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the optional folio, originator and date filters to the manager unchanged, so omitted
    ''' ones arrive as Nothing; dates travel as strings and any parsing is left to the manager.
    ''' </summary>
    Public Sub LoadInstances(ByVal oK2Manager As Object, Optional ByVal FolioFilter As String = Nothing, Optional ByVal OriginatorFilter As String = Nothing, Optional ByVal FromDate As String = Nothing, Optional ByVal ToDate As String = Nothing)
        Try
            Dim oProcessInstances As ProcessInstances
            If m_ProcSetID > 0 Then
                oProcessInstances = New ProcessInstances
                oProcessInstances = oK2Manager.GetProcessInstancesProcSet(m_ProcSetID, FolioFilter, OriginatorFilter, FromDate, ToDate)
                If Not IsNothing(oProcessInstances) Then
                    m_Instances = oProcessInstances
                End If
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Skipped when the name is empty or Nothing, since VB string comparison treats Nothing as
    ''' equal to an empty string; a Nothing result keeps the current list.
    ''' </summary>
    Public Sub LoadUserPermissions(ByVal oK2Manager As Object)
        Try
            Dim oPermissions As Permissions
            If Me.m_Name <> "" Then
                oPermissions = New Permissions
                oPermissions = oK2Manager.GetProcessUserPermissions(m_ProcSetID)
                If Not IsNothing(oPermissions) Then
                    m_UserPermissions = oPermissions
                End If
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Same rules as LoadUserPermissions, but fills the separate group list from the manager's
    ''' group lookup.
    ''' </summary>
    Public Sub LoadGroupPermissions(ByVal oK2Manager As Object)
        Dim oPermissions As Permissions
        Try
            If Me.m_Name <> "" Then
                oPermissions = New Permissions
                oPermissions = oK2Manager.GetProcessGroupPermissions(m_ProcSetID)
                If Not IsNothing(oPermissions) Then
                    m_GroupPermissions = oPermissions
                End If
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes six scalar fields; versions, instances and permissions are not part of this record,
    ''' so Load restores only these fields.
    ''' </summary>
    Friend Sub Save(ByVal ar As ArchiveX)
        Try
            ar.AddString(m_Name)
            ar.AddString(m_Description)
            ar.AddString(m_FullName)
            ar.AddString(m_Folder)
            ar.AddInt32(m_ProcSetID)
            ar.AddInt32(m_ProcID)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Installs an empty Processes before reading so that LoadProcessVersions(ArchiveX) can append
    ''' to it; the six reads mirror Save's order.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Dim oProcesses As New Processes
        Try
            Me.m_Processes = oProcesses
            m_Name = ar.GetString()
            m_Description = ar.GetString()
            m_FullName = ar.GetString()
            m_Folder = ar.GetString()
            m_ProcSetID = ar.GetInt32()
            m_ProcID = ar.GetInt32()
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Requires Load to have run first, since Load is what creates m_Processes. It has no Try
    ''' block, so archive errors reach the caller with their original type.
    ''' </summary>
    Friend Sub LoadProcessVersions(ByVal ar As ArchiveX)
        Dim i As Long
        Dim nCount As Long

        'Load items
        nCount = ar.GetInt32()
        For i = 1 To nCount
            Dim a As New Process
            a.Load(ar)
            Me.m_Processes.Add(a)
        Next
    End Sub
End Class
''' <summary>
''' List of ProcessInstance records, filled from an archive or returned by the manager.
''' </summary>
<Serializable()> Public Class ProcessInstances
    Implements IEnumerable
    Friend m_Items As New ArrayList
    ''' <summary>
    ''' Friend constructor, so outside code obtains this list only through the Instances properties.
    ''' </summary>
    Friend Sub New()

    End Sub
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator
    End Function
    Public ReadOnly Property Item(ByVal index As Integer) As ProcessInstance
        Get
            Return DirectCast(m_Items(index), ProcessInstance)
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return m_Items.Count
        End Get
    End Property
    Public Function Add(ByVal oProcessInstance As ProcessInstance)
        m_Items.Add(oProcessInstance)
    End Function

    ''' <summary>
    ''' Appends ProcessInstance records after an Int32 count; each record's length depends on the
    ''' archive Version through ProcessInstance.Load.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Dim i As Long
        Dim nCount As Long = 0

        Try
            nCount = ar.GetInt32()
            For i = 1 To nCount
                Dim a As New ProcessInstance
                a.Load(ar)
                Me.Add(a)
            Next
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
End Class
''' <summary>
''' One instance of a process version: identifiers, status, dates, originator, priority, expected
''' duration, folio and, from archive Version 2, the full name of its process set.
''' </summary>
<Serializable()> Public Class ProcessInstance
    Private m_ID As Long
    Private m_ProcID As Long
    Private m_Status As Integer
    Private m_StartDate As DateTime
    Private m_FinishDate As DateTime
    Private m_Originator As String
    Private m_Priority As Integer
    Private m_ExpectedDuration As Long
    Private m_Folio As String
    'Version Control
    Private m_ProcSetFullName As String

    Public Property ID() As Long
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Long)
            m_ID = Value
        End Set
    End Property
    Public Property ProcID() As Long
        Get
            Return m_ProcID
        End Get
        Set(ByVal Value As Long)
            m_ProcID = Value
        End Set
    End Property
    ''' <summary>
    ''' Status is kept as an Integer but exposed as a String: the getter formats it with CStr and
    ''' the setter parses it with CInt, so "3" stores 3 and a non-numeric string throws
    ''' InvalidCastException. CInt rounds halves to even, so "2.5" stores 2.
    ''' </summary>
    Public Property Status() As String
        Get
            Return CStr(m_Status)
        End Get
        Set(ByVal Value As String)
            m_Status = CInt(Value)
        End Set
    End Property
    Public Property StartDate() As DateTime
        Get
            Return m_StartDate
        End Get
        Set(ByVal Value As DateTime)
            m_StartDate = Value
        End Set
    End Property
    Public Property FinishDate() As DateTime
        Get
            Return m_FinishDate
        End Get
        Set(ByVal Value As DateTime)
            m_FinishDate = Value
        End Set
    End Property
    Public Property Originator() As String
        Get
            Return m_Originator
        End Get
        Set(ByVal Value As String)
            m_Originator = Value
        End Set
    End Property
    Public Property Priority() As Integer
        Get
            Return m_Priority
        End Get
        Set(ByVal Value As Integer)
            m_Priority = Value
        End Set
    End Property
    Public Property ExpectedDuration() As Long
        Get
            Return m_ExpectedDuration
        End Get
        Set(ByVal Value As Long)
            m_ExpectedDuration = Value
        End Set
    End Property
    Public Property Folio() As String
        Get
            Return m_Folio
        End Get
        Set(ByVal Value As String)
            m_Folio = Value
        End Set
    End Property

    Public Property ProcSetFullName() As String
        Get
            Return m_ProcSetFullName
        End Get
        Set(ByVal Value As String)
            Me.m_ProcSetFullName = Value
        End Set
    End Property


    ''' <summary>
    ''' Field order and widths must match Load; Status and Priority are written as Int16, and ID,
    ''' ProcID and ExpectedDuration as Int32.
    ''' </summary>
    Friend Sub Save(ByVal ar As ArchiveX)
        Try
            ar.AddInt32(m_ID)
            ar.AddInt32(m_ProcID)
            ar.AddInt16(m_Status)
            ar.AddDateTime(m_StartDate)
            ar.AddDateTime(m_FinishDate)
            ar.AddString(m_Originator)
            ar.AddInt16(m_Priority)
            ar.AddInt32(m_ExpectedDuration)
            ar.AddString(m_Folio)

            ' Only archives of Version 2 or later carry the process set full name, and Load
            ' applies the same test, so both sides stay aligned.
            If (CInt(ar.Version) >= 2) Then
                ar.AddString(Me.m_ProcSetFullName)
            End If

        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' GetInt16 results widen into Integer fields and GetInt32 results into Long fields, so these
    ''' reads never narrow a value.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Try
            m_ID = ar.GetInt32()
            m_ProcID = ar.GetInt32()
            m_Status = ar.GetInt16()
            m_StartDate = ar.GetDateTime()
            m_FinishDate = ar.GetDateTime()
            m_Originator = ar.GetString()
            m_Priority = ar.GetInt16()
            m_ExpectedDuration = ar.GetInt32()
            m_Folio = ar.GetString()

            If (CInt(ar.Version) >= 2) Then
                Me.m_ProcSetFullName = ar.GetString()
            End If

        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

End Class
''' <summary>
''' One version of a process: metadata, owners, version number and date, a default-version flag and,
''' once loaded, its instances.
''' </summary>
<Serializable()> Public Class Process
    Private m_MetaData As String
    Private m_Priority As Integer
    Private m_ExpectedDuration As Integer
    Private m_BusinessOwner As String
    Private m_TechnicalOwner As String
    Private m_ExportUser As String
    Private m_VersionNumber As Integer
    Private m_VersionDate As DateTime
    ''' <summary>
    ''' Nothing until LoadInstances with a manager returns a non-Nothing list; no constructor
    ''' creates it.
    ''' </summary>
    Private m_Instances As ProcessInstances
    Private m_ProcID As Integer
    Private m_DefaultVersion As Boolean = False

    Public Property ProcID() As Integer
        Get
            Return m_ProcID
        End Get
        Set(ByVal Value As Integer)
            m_ProcID = Value
        End Set
    End Property
    Public Property MetaData() As String
        Get
            Return m_MetaData
        End Get
        Set(ByVal Value As String)
            m_MetaData = Value
        End Set
    End Property
    Public Property Priority() As Integer
        Get
            Return m_Priority
        End Get
        Set(ByVal Value As Integer)
            m_Priority = Value
        End Set
    End Property
    Public Property ExpectedDuration() As Integer
        Get
            Return m_ExpectedDuration
        End Get
        Set(ByVal Value As Integer)
            m_ExpectedDuration = Value
        End Set
    End Property
    Public Property BusinessOwner() As String
        Get
            Return m_BusinessOwner
        End Get
        Set(ByVal Value As String)
            m_BusinessOwner = Value
        End Set
    End Property
    Public Property TechnicalOwner() As String
        Get
            Return m_TechnicalOwner
        End Get
        Set(ByVal Value As String)
            m_TechnicalOwner = Value
        End Set
    End Property
    Public Property ExportUser() As String
        Get
            Return m_ExportUser
        End Get
        Set(ByVal Value As String)
            m_ExportUser = Value
        End Set
    End Property
    Public Property VersionNumber() As Integer
        Get
            Return m_VersionNumber
        End Get
        Set(ByVal Value As Integer)
            m_VersionNumber = Value
        End Set
    End Property
    Public Property VersionDate() As DateTime
        Get
            Return m_VersionDate
        End Get
        Set(ByVal Value As DateTime)
            m_VersionDate = Value
        End Set
    End Property
    Public ReadOnly Property Instances() As ProcessInstances
        Get
            Return m_Instances
        End Get
    End Property
    Public Property DefaultVersion() As Boolean
        Get
            Return m_DefaultVersion
        End Get
        Set(ByVal Value As Boolean)
            m_DefaultVersion = Value
        End Set
    End Property
    ''' <summary>
    ''' Runs only for m_ProcID above 0; the manager call is late-bound, and a Nothing result leaves
    ''' any previous instances in place.
    ''' </summary>
    Public Sub LoadInstances(ByVal oK2Manager As Object)
        Try
            Dim oProcessInstances As ProcessInstances
            If m_ProcID > 0 Then
                oProcessInstances = New ProcessInstances
                oProcessInstances = oK2Manager.GetProcessInstances(m_ProcID)
                If Not IsNothing(oProcessInstances) Then
                    m_Instances = oProcessInstances
                End If
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Priority and VersionNumber are written as Int16 and the other integers as Int32; Load reads
    ''' them back with the same widths in the same order.
    ''' </summary>
    Friend Sub Save(ByVal ar As ArchiveX)
        Try
            ar.AddInt32(m_ProcID)
            ar.AddString(m_MetaData)
            ar.AddInt16(m_Priority)
            ar.AddInt32(m_ExpectedDuration)
            ar.AddString(m_BusinessOwner)
            ar.AddString(m_TechnicalOwner)
            ar.AddString(m_ExportUser)
            ar.AddInt16(m_VersionNumber)
            ar.AddDateTime(m_VersionDate)
            ar.AddBool(m_DefaultVersion)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
    Friend Sub Load(ByVal ar As ArchiveX)
        Try
            m_ProcID = ar.GetInt32()
            m_MetaData = ar.GetString()
            m_Priority = ar.GetInt16()
            m_ExpectedDuration = ar.GetInt32()
            m_BusinessOwner = ar.GetString()
            m_TechnicalOwner = ar.GetString()
            m_ExportUser = ar.GetString()
            m_VersionNumber = ar.GetInt16()
            m_VersionDate = ar.GetDateTime()
            m_DefaultVersion = ar.GetBool()
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Chosen over the Object overload when an ArchiveX is passed. It appends to m_Instances, so
    ''' that list must already exist, which in this code only the manager overload of LoadInstances
    ''' sets up. With no Try block, errors reach the caller with their original type.
    ''' </summary>
    Public Sub LoadInstances(ByVal ar As ArchiveX)
        Dim i As Long
        Dim nCount As Long
        nCount = ar.GetInt32()
        For i = 1 To nCount
            Dim a As New ProcessInstance
            a.Load(ar)
            Me.m_Instances.Add(a)
        Next
    End Sub
End Class
