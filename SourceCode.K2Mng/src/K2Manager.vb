Imports System.Web.Services

''' <summary>
''' Each public request method follows the same steps. It creates a fresh ArchiveX and writes the
''' command name, sometimes after the client version, then the arguments in a fixed order. It
''' finishes the archive with Update after the last field, sends it through Server.CSCClient.Call
''' with a CallApp target, and passes any reply archive to the Load of the matching result type. All
''' connection and log-on state lives in the Server field, so Login has to succeed before the other
''' calls can pass their checks.
''' </summary>
<WebService(Namespace:="SourceCode.K2Mng"), Serializable()> Public Class K2Manager
    ''' <summary>
    ''' GetUserManagerType compares the server's reply string with this value; only an exact match
    ''' counts as Active Directory.
    ''' </summary>
    Private Const ACTIVEDIRECTORY As String = "ADS"
    Private Const EXTERNAL As String = "External"

    ''' <summary>
    ''' Public and replaceable. ValidateAdminRights treats Nothing here as not logged on, and
    ''' GetErrorLogs swaps in the session copy when this object or its CSCClient is Nothing.
    ''' </summary>
    Public Server As New Server
    ''' <summary>
    ''' Pending string-table batch. The first Add, Edit or DeleteStringTableEntry call creates it
    ''' with the SaveStringTable command, and each later call appends one operation.
    ''' UpdateStringTable sends it and clears it. It belongs to this instance only.
    ''' </summary>
    Private arStringTable As ArchiveX = Nothing

    ''' <summary>
    ''' Cast to Short and passed as the second argument of CSCClient.Call. In this class every query
    ''' uses KmsvrCall, the error-profile changes and the first UpdateServerSettings request also
    ''' use KmsvrCall, admin-user changes use CallBothServerKmsvr, and the remaining changes use
    ''' ServerCall.
    ''' </summary>
    Friend Enum CallApp
        ServerCall = 2
        KmsvrCall = 3
        CallBothServerKmsvr = 4
    End Enum
    ''' <summary>
    ''' GetUserManagerType returns Unknown when the server sends no reply.
    ''' </summary>
    Public Enum UserManagerType
        ActiveDirectory = 1 'ADS = Active directory users manager
        External = 2
        Unknown = 3
    End Enum
    Public Enum IPCErrorType
        IPCSend = 20
        IPCReturn = 21
        IPCFetch = 22
        IPCDelete = 23
    End Enum
    ' A web method runs on a new K2Manager for each request, so the session keeps the logged-on
    ' server between them. Outside a web request there is no session.
    Private Shared ReadOnly Property Session() As SessionState.HttpSessionState
        Get
            If IsNothing(HttpContext.Current) Then Return Nothing
            Return HttpContext.Current.Session
        End Get
    End Property
    ''' <summary>
    ''' Most methods call this guard first. The checks run in order: Server is Nothing, LoggedOnUser
    ''' is Nothing, LoggedOnUser is blank after trimming, AdminRights is False. The first check that
    ''' fails throws a plain Exception with its own message, so a user name made only of spaces
    ''' counts as not logged on. The guard reads only the cached Server fields and sends nothing.
    ''' </summary>
    Public Sub ValidateAdminRights()
        If Me.Server Is Nothing Then
            Throw New Exception("Please log on to the K2.net server by using the Login function before making any additional calls to the Server.")
        End If

        If IsNothing(Me.Server.LoggedOnUser) Then
            Throw New Exception("Please make sure that the K2UserManager used implements a Login function which returns a user name before making any additional calls to the Server.")
        ElseIf Me.Server.LoggedOnUser.Trim.Length = 0 Then
            Throw New Exception("Please log on to the K2.net server by using the Login function before making any additional calls to the Server.")
        End If

        If Not Me.Server.AdminRights Then
            Throw New Exception("The User : '" & Me.Server.LoggedOnUser & "' does not have the necessary rights to perform this action, please contact your System Administrator")
        End If
    End Sub
    ''' <summary>
    ''' Puts the Server into the session under K2Mng.Server before logging on, so the entry exists
    ''' even if Server.Login returns False or throws. GetErrorLogs reads it back. The result is
    ''' whatever Server.Login returns, and its exceptions are not wrapped.
    ''' </summary>
    <WebMethod(MessageName:="LoginAuth", EnableSession:=True)> Public Function Login(ByVal ServerName As String, ByVal PortID As Integer) As Boolean
        Server.Name = ServerName
        Server.Port = PortID
        If Not IsNothing(Session) Then Session("K2Mng.Server") = Me.Server
        Return Me.Server.Login(Me.Server.Name, Me.Server.Port)
    End Function
    ''' <summary>
    ''' A blank or whitespace ConStr falls back to the two-argument Server.Login. A Nothing ConStr
    ''' throws on Trim before any log-on is tried, after the session entry has already been set.
    ''' </summary>
    <WebMethod(MessageName:="LoginConstr", EnableSession:=True)> Public Function Login(ByVal ServerName As String, ByVal PortID As Integer, ByVal ConStr As String) As Boolean
        Dim bReturn As Boolean

        Server.Name = ServerName
        Server.Port = PortID
        If Not IsNothing(Session) Then Session("K2Mng.Server") = Me.Server

        If ConStr.Trim.Length = 0 Then
            bReturn = Me.Server.Login(Me.Server.Name, Me.Server.Port)
        Else
            bReturn = Me.Server.Login(Me.Server.Name, Me.Server.Port, ConStr)
        End If

        Return bReturn
    End Function
    ''' <summary>
    ''' Does nothing when Server is Nothing. A failure inside Server.Logout reaches the caller as a
    ''' new plain Exception that carries only the original message, without its type or stack trace.
    ''' </summary>
    Public Sub Logout()
        Try
            If Not IsNothing(Server) Then
                Me.Server.Logout()
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends GetProcSets with no arguments and fills a ProcessSets from the reply; with no reply
    ''' the collection comes back empty. With no CSCClient the function reaches its end without
    ''' Return and yields Nothing, so callers have to check before indexing.
    ''' </summary>
    Public Function GetProcSets() As ProcessSets
        Try
            ValidateAdminRights()

            Dim oProcSets As New ProcessSets
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddString("GetProcSets")
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(K2Manager.CallApp.KmsvrCall))
                If Not IsNothing(arReturn) Then oProcSets.Load(arReturn)

                Return oProcSets
            End If
        Catch ex As Exception
            ' The rethrow keeps only the message. A failed admin check and a transport error both
            ' reach the caller as a plain Exception, with the original type and stack trace
            ' dropped. The query methods below repeat this pattern.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The set ID is the only field after the command name and is written with AddInt32. The reply
    ''' loads into Processes, and without a client the result is Nothing, as in GetProcSets.
    ''' </summary>
    Public Function GetProcessVersions(ByVal ProcSetID As Int64) As Processes
        Try
            ValidateAdminRights()

            Dim oProcesses As New Processes
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddString("GetProcessVersions")
                ar.AddInt32(ProcSetID)
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(K2Manager.CallApp.KmsvrCall))
                If Not IsNothing(arReturn) Then oProcesses.Load(arReturn)

                Return oProcesses
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' A query with no arguments whose reply loads into ProcessFolders; the Nothing-without-client
    ''' rule of GetProcSets applies.
    ''' </summary>
    Public Function GetProcessFolders() As ProcessFolders
        Try
            ValidateAdminRights()
            Dim oProcessFolders As New ProcessFolders
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddString("GetProcessFolders")
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(K2Manager.CallApp.KmsvrCall))
                If Not IsNothing(arReturn) Then oProcessFolders.Load(arReturn)
                Return oProcessFolders
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Among the four GetProcessInstances overloads, only this one writes the client version ahead
    ''' of the command. It is also the only one whose Return sits outside the If, so it returns an
    ''' empty collection rather than Nothing when there is no client. It fills the same three fields
    ''' as the other overloads with process ID 0, an empty folio and a trailing 0.
    ''' </summary>
    Public Function GetProcessInstances() As ProcessInstances
        Try
            ValidateAdminRights()

            Dim oProcessInstances As New ProcessInstances
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddVersion(Server.CSCClient.Version)
                ar.AddString("GetProcessInstances")
                ar.AddInt32(0)
                ar.AddString("")
                ar.AddInt32(0)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(K2Manager.CallApp.KmsvrCall))
                If Not IsNothing(arReturn) Then oProcessInstances.Load(arReturn)
            End If

            Return oProcessInstances
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Filters by process ID with an empty folio; the trailing 0 is written by every overload.
    ''' </summary>
    Public Function GetProcessInstances(ByVal ProcID As Int64) As ProcessInstances
        Try
            ValidateAdminRights()

            Dim oProcessInstances As New ProcessInstances
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddString("GetProcessInstances")
                ar.AddInt32(ProcID)
                ar.AddString("")
                ar.AddInt32(0)
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(K2Manager.CallApp.KmsvrCall))
                If Not IsNothing(arReturn) Then oProcessInstances.Load(arReturn)
                Return oProcessInstances
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same layout as the ProcID overload, with the caller's folio passed unchanged in the string
    ''' field.
    ''' </summary>
    Public Function GetProcessInstances(ByVal ProcID As Int64, ByVal Folio As String) As ProcessInstances
        Try
            ValidateAdminRights()

            Dim oProcessInstances As New ProcessInstances
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddString("GetProcessInstances")
                ar.AddInt32(ProcID)
                ar.AddString(Folio)
                ar.AddInt32(0)
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(K2Manager.CallApp.KmsvrCall))
                If Not IsNothing(arReturn) Then oProcessInstances.Load(arReturn)
                Return oProcessInstances
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes 0 in the process-ID field, the same value the no-argument overload uses there, so
    ''' only the folio narrows the query. A String argument selects this overload and an integer
    ''' argument selects the ProcID one.
    ''' </summary>
    Public Function GetProcessInstances(ByVal Folio As String) As ProcessInstances
        Try
            ValidateAdminRights()

            Dim oProcessInstances As New ProcessInstances
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddString("GetProcessInstances")
                ar.AddInt32(0)
                ar.AddString(Folio)
                ar.AddInt32(0)
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(K2Manager.CallApp.KmsvrCall))
                If Not IsNothing(arReturn) Then oProcessInstances.Load(arReturn)
                Return oProcessInstances
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' All five fields are always written, in the order set ID, folio, originator, from date, to
    ''' date. An omitted string is sent as an empty string, so omitting it and passing "" look the
    ''' same on the wire. An omitted date reaches AddDateTime as Nothing, and a given date is passed
    ''' to AddDateTime as the caller's string.
    ''' </summary>
    Public Function GetProcessInstancesProcSet(ByVal ProcSetID As Int64, Optional ByVal Folio As String = Nothing, Optional ByVal Originator As String = Nothing, Optional ByVal FromDate As String = Nothing, Optional ByVal ToDate As String = Nothing) As ProcessInstances
        Try
            ValidateAdminRights()

            Dim oProcessInstances As New ProcessInstances
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddString("GetProcessInstancesProcSet")
                ar.AddInt32(ProcSetID)
                If IsNothing(Folio) Then
                    ar.AddString("")
                Else
                    ar.AddString(Folio)
                End If
                If IsNothing(Originator) Then
                    ar.AddString("")
                Else
                    ar.AddString(Originator)
                End If
                If IsNothing(FromDate) Then
                    ar.AddDateTime(Nothing)
                Else
                    ar.AddDateTime(FromDate)
                End If
                If IsNothing(ToDate) Then
                    ar.AddDateTime(Nothing)
                Else
                    ar.AddDateTime(ToDate)
                End If
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(K2Manager.CallApp.KmsvrCall))
                If Not IsNothing(arReturn) Then oProcessInstances.Load(arReturn)
                Return oProcessInstances
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Like GetProcessInstancesProcSet, but keyed by FullName instead of a set ID and preceded by
    ''' the client version. With every argument omitted it sends the version, the command, three
    ''' empty strings and two Nothing dates.
    ''' </summary>
    Public Function GetProcessInstancesAll(Optional ByVal FullName As String = Nothing, Optional ByVal Folio As String = Nothing, Optional ByVal Originator As String = Nothing, Optional ByVal FromDate As String = Nothing, Optional ByVal ToDate As String = Nothing) As ProcessInstances
        Try
            ValidateAdminRights()

            Dim oProcessInstances As New ProcessInstances
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddVersion(Server.CSCClient.Version)

                ar.AddString("GetProcessInstancesAll")
                If IsNothing(FullName) Then
                    ar.AddString("")
                Else
                    ar.AddString(FullName)
                End If
                If IsNothing(Folio) Then
                    ar.AddString("")
                Else
                    ar.AddString(Folio)
                End If
                If IsNothing(Originator) Then
                    ar.AddString("")
                Else
                    ar.AddString(Originator)
                End If
                If IsNothing(FromDate) Then
                    ar.AddDateTime(Nothing)
                Else
                    ar.AddDateTime(FromDate)
                End If
                If IsNothing(ToDate) Then
                    ar.AddDateTime(Nothing)
                Else
                    ar.AddDateTime(ToDate)
                End If
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(K2Manager.CallApp.KmsvrCall))
                If Not IsNothing(arReturn) Then oProcessInstances.Load(arReturn)
                Return oProcessInstances
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    'Error Profiles
    Public Function GetErrorProfiles() As ErrorProfiles
        Try
            ValidateAdminRights()

            ' No arguments are sent. A missing reply leaves the collection empty rather than
            ' Nothing, while a missing client yields Nothing.
            Dim oErrorProfiles As New ErrorProfiles
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddString("GetErrorProfiles")
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then oErrorProfiles.Load(arReturn)

                Return oErrorProfiles
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The wire command is InsertErrorProfile, followed by the profile's own Save layout. When a
    ''' reply arrives, its first Int64 is taken as the new ID and stored in both the result and,
    ''' through ByRef, the caller's profile. With no reply the result is 0 and the profile keeps its
    ''' old ID.
    ''' </summary>
    Public Function CreateErrorProfile(ByRef oErrorProfile As ErrorProfile) As Int64
        Try
            ValidateAdminRights()

            Dim ID As Int64
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            ID = 0
            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddString("InsertErrorProfile")

                oErrorProfile.Save(ar)

                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then
                    ID = arReturn.GetInt64
                    oErrorProfile.ID = ID
                End If

                Return ID
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sends the profile in the same Save layout as CreateErrorProfile and returns the Boolean the
    ''' server writes back. The result is False when no reply comes, and also False, as the Boolean
    ''' default, when there is no client and the function ends without Return.
    ''' </summary>
    Public Function UpdateErrorProfile(ByVal oErrorProfile As ErrorProfile) As Boolean
        Try
            ValidateAdminRights()

            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX
            Dim bReturn As Boolean

            bReturn = False

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddString("UpdateErrorProfile")
                oErrorProfile.Save(ar)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then bReturn = arReturn.GetBool

                Return bReturn

            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Only the Int64 profile ID follows the command name; the result follows the same rules as
    ''' UpdateErrorProfile.
    ''' </summary>
    Public Function DeleteErrorProfile(ByVal ErrorProfileID As Int64) As Boolean
        Try
            ValidateAdminRights()

            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX
            Dim bReturn As Boolean

            bReturn = False

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddString("DeleteErrorProfile")
                ar.AddInt64(ErrorProfileID)
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then bReturn = arReturn.GetBool

                Return bReturn

            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' The only method that reads the session back. When a session exists and Server or its
    ''' CSCClient is Nothing, it takes the Server stored by Login. Without a session, or when the
    ''' current Server already has a client, nothing is replaced. A missing session entry sets
    ''' Server to Nothing, and ValidateAdminRights then throws its log-on message.
    ''' </summary>
    <WebMethod(EnableSession:=True)> Public Function GetErrorLogs(ByVal ErrorProfileID As Int64) As ErrorLog
        Try
            If Not IsNothing(Session) AndAlso (IsNothing(Me.Server) OrElse IsNothing(Me.Server.CSCClient)) Then Me.Server = Session("K2Mng.Server")
            ValidateAdminRights()

            Dim oErrorLog As New ErrorLog
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ' The client version leads this request, ahead of the command and the Int64
                ' profile ID.
                ar.AddVersion(Server.CSCClient.Version)
                ar.AddString("GetErrorLogs")
                ar.AddInt64(ErrorProfileID)
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then oErrorLog.Load(arReturn)

                Return oErrorLog
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    'Queue Manager
    Public Function GetDestQueues() As DestQueues
        Try
            ValidateAdminRights()

            ' A query with no arguments whose reply loads into DestQueues; there is no filter, so
            ' the server decides which queues are listed.
            Dim oDestQueues As New DestQueues
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddString("GetDestQueues")
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then oDestQueues.Load(arReturn)

                Return oDestQueues
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    'String Table
    Public Function GetStringTable(ByVal PrimaryFolder As String) As StringTable
        Try
            ValidateAdminRights()

            ' Reads one primary folder's table from the server. Entries queued by the
            ' StringTableEntry methods do not reach the server before UpdateStringTable, so they
            ' cannot appear here until then.
            Dim oStringTable As New StringTable
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddString("GetStringTable")
                ar.AddString(PrimaryFolder)
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then oStringTable.Load(arReturn)

                Return oStringTable
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Queues an add and sends nothing. Opcode byte 1 comes before folder, name and value. Edit
    ''' uses 2 with an extra initial name, and Delete uses 3 without a value, so entries in the
    ''' batch are told apart by this byte. For example, an add followed by a delete gives
    ''' SaveStringTable, 1, F, N, V, 3, F, N. The function has no return type, so it returns Nothing
    ''' as Object, and its admin check is outside any Try, so that exception is not wrapped.
    ''' </summary>
    Public Function AddStringTableEntry(ByVal PrimaryFolder As String, ByVal Name As String, ByVal Value As String)
        ValidateAdminRights()

        ' The command name is written once, when the batch starts; every later operation is
        ' appended after it.
        If arStringTable Is Nothing Then
            arStringTable = New ArchiveX
            arStringTable.AddString("SaveStringTable")
        End If
        arStringTable.AddByte(1)
        arStringTable.AddString(PrimaryFolder)
        arStringTable.AddString(Name)
        arStringTable.AddString(Value)
    End Function
    ''' <summary>
    ''' Writes opcode 2, then folder, InitialName, Name and Value in that order, so one operation
    ''' carries both the old and the new name.
    ''' </summary>
    Public Function EditStringTableEntry(ByVal PrimaryFolder As String, ByVal InitialName As String, ByVal Name As String, ByVal Value As String)
        ValidateAdminRights()

        If arStringTable Is Nothing Then
            arStringTable = New ArchiveX
            arStringTable.AddString("SaveStringTable")
        End If
        arStringTable.AddByte(2)
        arStringTable.AddString(PrimaryFolder)
        arStringTable.AddString(InitialName)
        arStringTable.AddString(Name)
        arStringTable.AddString(Value)
    End Function
    ''' <summary>
    ''' Opcode 3 is followed by folder and name only; nothing reaches the server until
    ''' UpdateStringTable runs.
    ''' </summary>
    Public Function DeleteStringTableEntry(ByVal PrimaryFolder As String, ByVal Name As String)
        ValidateAdminRights()

        If arStringTable Is Nothing Then
            arStringTable = New ArchiveX
            arStringTable.AddString("SaveStringTable")
        End If
        arStringTable.AddByte(3)
        arStringTable.AddString(PrimaryFolder)
        arStringTable.AddString(Name)
    End Function
    ''' <summary>
    ''' Sends the whole queued batch as one ServerCall request and returns True once Call returns,
    ''' whatever the reply holds. With no queued batch, or no client, it ends without Return and
    ''' yields False; without a client the batch stays queued for a later attempt.
    ''' </summary>
    Public Function UpdateStringTable() As Boolean
        Try
            ValidateAdminRights()

            Dim ar As New ArchiveX
            Dim arReturn As New ArchiveX

            If Not IsNothing(arStringTable) Then
                ar = arStringTable
                If Not IsNothing(Me.Server.CSCClient) Then

                    ar.Update()
                    ' The batch is cleared before Call, so if Call throws, the queued entries are
                    ' already gone and have to be queued again.
                    arStringTable = Nothing

                    arReturn = Server.CSCClient.Call(ar, CShort(CallApp.ServerCall))
                    Return True

                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The request holds the queue ID and the interval and is built before the client check, but it
    ''' is only sent when a client exists. True means Call returned; False, the Boolean default,
    ''' means there was no client.
    ''' </summary>
    Public Function UpdateDestQueue(ByVal DestQueueID As Int32, ByVal Interval As Int32) As Boolean
        Try
            ValidateAdminRights()

            Dim ar As New ArchiveX
            Dim arReturn As New ArchiveX

            ar.AddString("SaveDestQueue")
            ar.AddInt32(DestQueueID)
            ar.AddInt32(Interval)
            If Not IsNothing(Me.Server.CSCClient) Then

                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.ServerCall))

                Return True
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same shape and return rule as UpdateDestQueue, with only the queue ID after the command.
    ''' </summary>
    Public Function RefreshDestQueue(ByVal DestQueueID As Int32) As Boolean
        Try
            ValidateAdminRights()

            Dim ar As New ArchiveX
            Dim arReturn As New ArchiveX

            ar.AddString("RefreshDestQueue")
            ar.AddInt32(DestQueueID)
            If Not IsNothing(Me.Server.CSCClient) Then

                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.ServerCall))

                Return True
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    'Domains
    Public Function GetDomains() As Domains
        Try
            ' Unlike most queries this method does not call ValidateAdminRights, so the
            ' client-side admin check is skipped. A Nothing Server surfaces as a
            ' NullReferenceException message rethrown by the Catch.
            Dim oDomains As New Domains
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddString("GetDomains")
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then oDomains.Load(arReturn)

                Return oDomains
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    'Message Repair functions
    Public Function GetCodeItem(ByVal CodeID As Int64) As CodeItem
        Try
            ValidateAdminRights()

            ' CodeItem.Load reads the reply as an Int64 ID, the code text, the name and an Int32
            ' type, in that order.
            Dim oCodeItem As New CodeItem
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddString("GetCodeItem")
                ar.AddInt64(CodeID)
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then oCodeItem.Load(arReturn)

                Return oCodeItem
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetIPCErrorDetails(ByVal ID As Int64) As IPCErrorDetails
        Try
            ValidateAdminRights()

            ' Looks up one IPC error by its Int64 ID. GetIPCReturnErrorDetails below sends the
            ' same layout under another command name and fills IPCReturnErrorDetails instead.
            Dim ipcErrorDetails As New IPCErrorDetails
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddString("GetIPCErrorDetails")
                ar.AddInt64(ID)
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then ipcErrorDetails.Load(arReturn)

                Return ipcErrorDetails

            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetIPCReturnErrorDetails(ByVal ID As Int64) As IPCReturnErrorDetails
        Try
            ValidateAdminRights()

            Dim ipcReturnErrorDetails As New IPCReturnErrorDetails
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddString("GetIPCReturnErrorDetails")
                ar.AddInt64(ID)
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then ipcReturnErrorDetails.Load(arReturn)

                Return ipcReturnErrorDetails

            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The process instance ID is written before the error ID, the reverse of the parameter order.
    ''' The result is True once Call returns and False on any exception, a failed admin check
    ''' included, so the cause does not reach the caller. Without a client the Boolean default False
    ''' is returned as well.
    ''' </summary>
    Public Function RepairError(ByVal ErrorID As Int64, ByVal ProcInstID As Int64, ByVal CodeText As String) As Boolean
        Try
            ValidateAdminRights()

            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddString("RepairError")
                ar.AddInt32(ProcInstID)
                ar.AddInt32(ErrorID)
                ar.AddString(CodeText)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.ServerCall))
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends error ID, target server name, port, connection string and process name in that order.
    ''' True and False follow the same rules as RepairError.
    ''' </summary>
    Public Function RepairIPCError(ByVal ErrorID As Int64, ByVal K2Server As String, ByVal Port As Integer, ByVal Constr As String, ByVal Process As String) As Boolean
        Try
            ValidateAdminRights()

            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddString("RepairIPCError")
                ar.AddInt32(ErrorID)
                ar.AddString(K2Server)
                ar.AddInt32(Port)
                ar.AddString(Constr)
                ar.AddString(Process)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.ServerCall))
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The short form of RepairIPCError, with only the error ID, server name and port.
    ''' </summary>
    Public Function RepairIPCReturnError(ByVal ErrorID As Int64, ByVal K2Server As String, ByVal Port As Integer) As Boolean
        Try
            ValidateAdminRights()

            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddString("RepairIPCReturnError")
                ar.AddInt32(ErrorID)
                ar.AddString(K2Server)
                ar.AddInt32(Port)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.ServerCall))
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Puts 0 in the process instance field so the layout matches the three-argument overload. For
    ''' example, RepairError(12, code) sends RepairError, 0, 12, code.
    ''' </summary>
    Public Function RepairError(ByVal ErrorID As Int64, ByVal CodeText As String) As Boolean
        Try
            ValidateAdminRights()

            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddString("RepairError")
                ar.AddInt32(0)
                ar.AddInt32(ErrorID)
                ar.AddString(CodeText)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.ServerCall))
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    'Process Management Methods
    Public Function StartProcessInstances(ByVal ProcInstID As Int64) As Boolean
        Try
            ValidateAdminRights()

            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ' The server command is StartStoppedProcessInstance. True only means Call returned
                ' without an exception.
                ar.AddString("StartStoppedProcessInstance")
                ar.AddInt32(ProcInstID)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.ServerCall))
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function StopProcessInstances(ByVal ProcInstID As Int64) As Boolean
        Try
            ValidateAdminRights()

            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ' Sends StopProcessInstance with the instance ID; the True and False rules are the
                ' same as in StartProcessInstances.
                ar.AddString("StopProcessInstance")
                ar.AddInt32(ProcInstID)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.ServerCall))
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function DeleteProcessInstances(ByVal ProcInstID As Int64, ByVal DeleteLogEntries As Boolean) As Boolean
        Try
            ValidateAdminRights()

            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ' The DeleteLogEntries flag follows the instance ID as a Boolean field.
                ar.AddString("RemoveProcessInstance")
                ar.AddInt32(ProcInstID)
                ar.AddBool(DeleteLogEntries)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.ServerCall))
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    'User Management Methods
    Public Function GetUserManagerType() As UserManagerType
        ' No admin check is made here. The first string of the reply decides the result: exactly
        ' ADS gives ActiveDirectory, any other string such as LDAP gives External, and no reply
        ' gives Unknown. The client version leads the request.
        Dim arReturn As New ArchiveX
        Dim ar As New ArchiveX

        Try
            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddVersion(Server.CSCClient.Version)
                ar.AddString("GetUserManagerType")
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(K2Manager.CallApp.KmsvrCall))
                If Not IsNothing(arReturn) Then
                    If arReturn.GetString() = ACTIVEDIRECTORY Then
                        Return UserManagerType.ActiveDirectory
                    Else
                        Return UserManagerType.External
                    End If
                Else
                    Return UserManagerType.Unknown
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The shorter overloads pass Nothing for the missing filters and an empty LDAP path, so every
    ''' call ends in the four-argument form.
    ''' </summary>
    Public Function GetUsers(ByVal UserName As String) As Users
        Return GetUsers(UserName, Nothing, Nothing, "")
    End Function

    Public Function GetUsers(ByVal UserName As String, ByVal Description As String) As Users
        Return GetUsers(UserName, Description, Nothing, "")
    End Function

    Public Function GetUsers(ByVal UserName As String, ByVal Description As String, ByVal EmailAddress As String) As Users
        Return GetUsers(UserName, Description, EmailAddress, "")
    End Function

    ''' <summary>
    ''' No admin check is made here. Each filter is normalised: Nothing, an empty string, or exactly
    ''' *, ** or == after trimming becomes an empty string, and any other text is sent untrimmed.
    ''' For example, " * " is sent as an empty string while " ann " keeps its spaces. The version
    ''' goes first, then the command and the three filters.
    ''' </summary>
    Public Function GetUsers(ByVal UserName As String, ByVal Description As String, ByVal EmailAddress As String, ByVal LDAPPath As String) As Users
        Try
            Dim oUsers As New Users
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddVersion(Server.CSCClient.Version)

                If Not UserName Is Nothing Then
                    If UserName.Length = 0 Then
                        UserName = ""
                    ElseIf UserName.Trim = "*" Then
                        UserName = ""
                    ElseIf UserName.Trim = "**" Then
                        UserName = ""
                    ElseIf UserName.Trim = "==" Then
                        UserName = ""
                    End If
                Else : UserName = ""
                End If

                If Not Description Is Nothing Then
                    If Description.Length = 0 Then
                        Description = ""
                    ElseIf Description.Trim = "*" Then
                        Description = ""
                    ElseIf Description.Trim = "**" Then
                        Description = ""
                    ElseIf Description.Trim = "==" Then
                        Description = ""
                    End If
                Else : Description = ""
                End If

                If Not EmailAddress Is Nothing Then
                    If EmailAddress.Length = 0 Then
                        EmailAddress = ""
                    ElseIf EmailAddress.Trim = "*" Then
                        EmailAddress = ""
                    ElseIf EmailAddress.Trim = "**" Then
                        EmailAddress = ""
                    ElseIf EmailAddress.Trim = "==" Then
                        EmailAddress = ""
                    End If
                Else : EmailAddress = ""
                End If

                ar.AddString("GetUsers")
                ar.AddString(UserName)
                ar.AddString(Description)
                ar.AddString(EmailAddress)

                'If the client version is 2 or greater, add the LDAP path parameter
                If Convert.ToInt32(Server.CSCClient.Version) >= 2 Then
                    ' The field is added only when the client version converts to 2 or more, so
                    ' the archive length depends on the version written at its head. A version
                    ' that Convert.ToInt32 cannot read throws, and the Catch turns that into a
                    ' plain Exception.
                    ar.AddString(LDAPPath)
                End If

                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(K2Manager.CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then oUsers.Load(arReturn)

                Return oUsers
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Like the GetUsers overloads, a missing description becomes Nothing and the LDAP path becomes
    ''' empty, ending in the three-argument form.
    ''' </summary>
    Public Function GetGroups(ByVal GroupName As String) As Groups
        Return GetGroups(GroupName, Nothing, "")
    End Function
    Public Function GetGroups(ByVal GroupName As String, ByVal Description As String) As Groups
        Return GetGroups(GroupName, Description, "")
    End Function

    ''' <summary>
    ''' Applies the same normalisation as GetUsers to GroupName and Description and the same
    ''' version-2 rule to LDAPPath, again with no admin check.
    ''' </summary>
    Public Function GetGroups(ByVal GroupName As String, ByVal Description As String, ByVal LDAPPath As String) As Groups
        Try
            Dim oGroups As New Groups
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddVersion(Server.CSCClient.Version)

                If Not GroupName Is Nothing Then
                    If GroupName.Length = 0 Then
                        GroupName = ""
                    ElseIf GroupName.Trim = "*" Then
                        GroupName = ""
                    ElseIf GroupName.Trim = "**" Then
                        GroupName = ""
                    ElseIf GroupName.Trim = "==" Then
                        GroupName = ""
                    End If
                Else : GroupName = ""
                End If

                If Not Description Is Nothing Then
                    If Description.Length = 0 Then
                        Description = ""
                    ElseIf Description.Trim = "*" Then
                        Description = ""
                    ElseIf Description.Trim = "**" Then
                        Description = ""
                    ElseIf Description.Trim = "==" Then
                        Description = ""
                    End If
                Else : Description = ""
                End If

                ar.AddString("GetGroups")
                ar.AddString(GroupName)
                ar.AddString(Description)

                'If the client version is 2 or greater, add the LDAP path parameter
                If Convert.ToInt32(Server.CSCClient.Version) >= 2 Then
                    ar.AddString(LDAPPath)
                End If

                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then oGroups.Load(arReturn)

                Return oGroups
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetUserPermissions(ByVal UserName As String) As Permissions
        Try
            ValidateAdminRights()

            Dim oPermissions As New Permissions
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            ' The version, the command and then the user name exactly as given; unlike GetUsers
            ' there is no wildcard normalisation. GetGroupPermissions below does the same for a
            ' group name.
            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddVersion(Server.CSCClient.Version)
                ar.AddString("GetUserPermissions")
                ar.AddString(UserName)
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then oPermissions.Load(arReturn)

                Return oPermissions
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetGroupPermissions(ByVal GroupName As String) As Permissions
        Try
            ValidateAdminRights()

            Dim oPermissions As New Permissions
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddVersion(Server.CSCClient.Version)
                ar.AddString("GetGroupPermissions")
                ar.AddString(GroupName)
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then oPermissions.Load(arReturn)

                Return oPermissions
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetProcessUserPermissions(ByVal ProcSetID As Integer) As Permissions
        Try
            ValidateAdminRights()

            Dim oPermissions As New Permissions
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            ' The server command is GetProcSetUserPermissions with a process set ID.
            ' GetProcessGroupPermissions below differs only in its command name.
            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddVersion(Server.CSCClient.Version)
                ar.AddString("GetProcSetUserPermissions")
                ar.AddInt32(ProcSetID)
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then oPermissions.Load(arReturn)

                Return oPermissions
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetProcessGroupPermissions(ByVal ProcSetId As Integer) As Permissions
        Try
            ValidateAdminRights()

            Dim oPermissions As New Permissions
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then

                ar.AddVersion(Server.CSCClient.Version)
                ar.AddString("GetProcSetGroupPermissions")
                ar.AddInt32(ProcSetId)
                ar.Update()

                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))

                If Not IsNothing(arReturn) Then oPermissions.Load(arReturn)

                Return oPermissions
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Identifies the set by name, not by ID, and writes the chosen process ID after it under
    ''' SaveProcVerDefault. True or False follows the same rules as the repair methods.
    ''' </summary>
    Public Function SetDefaultProcess(ByVal ProcSetName As String, ByVal ProcessID As Int32) As Boolean
        Try

            ValidateAdminRights()

            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddString("SaveProcVerDefault")
                ar.AddString(ProcSetName)
                ar.AddInt32(ProcessID)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.ServerCall))
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends two requests in order. The first, UpdateServerSettings to KmsvrCall, carries the
    ''' server ID, an XML block of user-manager, retry and managed-user settings, then the database,
    ''' log database, thread-pool, framework and trace fields in a fixed order. The second,
    ''' SaveAnonymous to ServerCall, repeats the anonymous flag alone. If the first Call throws, the
    ''' second is never sent. The function has no return type, so it returns True as Object after
    ''' both calls and Nothing when there is no client.
    ''' </summary>
    Public Function UpdateServerSettings()
        Try
            ValidateAdminRights()

            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX
            Dim strSettings As String = ""
            Dim bAnonymous As Boolean

            ar.AddString("UpdateServerSettings")
            ' The command and server ID are written before the client check, but they are only
            ' sent inside it.
            ar.AddInt32(Me.Server.ServerID)
            If Not IsNothing(Me.Server.CSCClient) Then
                strSettings &= "<Root>"

                strSettings &= "<ServerSetting Name=""Anonymous"""
                ' Booleans and numbers are concatenated through their string form, so True gives
                ' Value="True". Only the four user-manager strings are escaped; for example, a
                ' UMName of A&B is written as A&amp;B.
                strSettings &= " Value=""" & Me.Server.AllowAnonymous & """/>"
                ' Kept for the separate SaveAnonymous request that follows the first call.
                bAnonymous = Me.Server.AllowAnonymous

                strSettings &= "<ServerSetting Name=""UMName"""
                strSettings &= " Value=""" & SecurityElement.Escape(Me.Server.UMName) & """/>"

                strSettings &= "<ServerSetting Name=""UMAssembly"""
                strSettings &= " Value=""" & SecurityElement.Escape(Me.Server.UMAssembly) & """/>"

                strSettings &= "<ServerSetting Name=""UMType"""
                strSettings &= " Value=""" & SecurityElement.Escape(Me.Server.UMType) & """/>"

                strSettings &= "<ServerSetting Name=""UMData"""
                strSettings &= " Value=""" & SecurityElement.Escape(Me.Server.UMData) & """/>"

                strSettings &= "<ServerSetting Name=""IPCRetryCount"""
                strSettings &= " Value=""" & Me.Server.IPCRetryCount & """/>"

                strSettings &= "<ServerSetting Name=""IPCRetryInterval"""
                strSettings &= " Value=""" & Me.Server.IPCRetryInterval & """/>"

                strSettings &= "<ServerSetting Name=""ManagedUsers"""
                strSettings &= " Value=""" & Me.Server.ManagedUsersEnableForWorklist & """/>"

                strSettings &= "</Root>"
                ar.AddString(strSettings)
                ar.AddString(Me.Server.DBServer)
                ar.AddString(Me.Server.DBName)
                ar.AddString(Me.Server.DBUser)
                ar.AddString(Me.Server.DBPassword)
                ar.AddBool(Me.Server.DBUseWinAuth)
                ar.AddString(Me.Server.LogDBServer)
                ar.AddString(Me.Server.LogDBName)
                ar.AddString(Me.Server.LogDBUser)
                ar.AddString(Me.Server.LogDBPassword)
                ar.AddBool(Me.Server.LogDBUseWinAuth)
                ar.AddString(Me.Server.ThreadPooling)
                ar.AddInt16(Me.Server.ThreadPoolingCount)
                ar.AddString(Me.Server.LogThreadPoolingPriority)
                ar.AddInt16(Me.Server.LogThreadPoolingCount)
                ar.AddString(Me.Server.FrameworkVersion)
                ar.AddBool(Me.Server.Trace)
                ar.AddString(Me.Server.TraceFile)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))
                ' The second request gets a fresh pair of archives because the first archive has
                ' already been finished with Update and sent.
                arReturn = Nothing
                ar = Nothing
                arReturn = New ArchiveX
                ar = New ArchiveX
                ar.AddString("SaveAnonymous")
                ar.AddBool(bAnonymous)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.ServerCall))
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    'Activities
    Public Function GetProcInstActivities(ByVal ProcInstId As Integer) As Activities
        Try
            ValidateAdminRights()

            ' Only the instance ID follows the command, and the reply loads into Activities.
            Dim oActivities As New Activities
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddString("GetProcInstActivities")
                ar.AddInt32(ProcInstId)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))
                If Not IsNothing(arReturn) Then oActivities.Load(arReturn)
                Return oActivities
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sends the instance ID, the activity name and a final False flag that callers cannot change.
    ''' The result is True once Call returns and False on any exception.
    ''' </summary>
    Public Function GotoActivity(ByVal ProcInstID As Integer, ByVal ActivityName As String) As Boolean
        Try
            ValidateAdminRights()

            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddString("GotoActivity")
                ar.AddInt32(ProcInstID)
                ar.AddString(ActivityName)
                ar.AddBool(False)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.ServerCall))
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    'Worklist Items
    Public Function GetWorkListItems(Optional ByVal Destination As String = Nothing, Optional ByVal ProcessName As String = Nothing, Optional ByVal ActivityName As String = Nothing, Optional ByVal EventName As String = Nothing, Optional ByVal Folio As String = Nothing, Optional ByVal FromDate As String = Nothing, Optional ByVal ToDate As String = Nothing) As WorkListItems
        Try
            ValidateAdminRights()

            ' Seven filters follow the version and command in a fixed order: destination, process,
            ' activity, event, folio, from date and to date. Omitted strings become empty and
            ' omitted dates Nothing, as in GetProcessInstancesProcSet.
            Dim oWorkListItems As New WorkListItems
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddVersion(Server.CSCClient.Version)
                ar.AddString("GetWorkListItems")
                If IsNothing(Destination) Then
                    ar.AddString("")
                Else
                    ar.AddString(Destination)
                End If
                If IsNothing(ProcessName) Then
                    ar.AddString("")
                Else
                    ar.AddString(ProcessName)
                End If
                If IsNothing(ActivityName) Then
                    ar.AddString("")
                Else
                    ar.AddString(ActivityName)
                End If
                If IsNothing(EventName) Then
                    ar.AddString("")
                Else
                    ar.AddString(EventName)
                End If
                If IsNothing(Folio) Then
                    ar.AddString("")
                Else
                    ar.AddString(Folio)
                End If
                If IsNothing(FromDate) Then
                    ar.AddDateTime(Nothing)
                Else
                    ar.AddDateTime(FromDate)
                End If
                If IsNothing(ToDate) Then
                    ar.AddDateTime(Nothing)
                Else
                    ar.AddDateTime(ToDate)
                End If
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))
                If Not IsNothing(arReturn) Then oWorkListItems.Load(arReturn)
                Return oWorkListItems
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Declared without a return type, so it returns an Object: True after Call, False on any
    ''' exception, and Nothing when there is no client.
    ''' </summary>
    Public Function RedirectWorklistItem(ByVal WorklistItemID As Integer, ByVal UserName As String)
        Try
            ValidateAdminRights()

            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddString("RedirectWorklistItem")
                ar.AddInt32(WorklistItemID)
                ar.AddString(UserName)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.ServerCall))
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same return rule as RedirectWorklistItem; only the item ID is sent.
    ''' </summary>
    Public Function ReleaseWorklistItem(ByVal WorklistItemID As Integer)
        Try
            ValidateAdminRights()

            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddString("ReleaseWorklistItem")
                ar.AddInt32(WorklistItemID)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.ServerCall))
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    'Admin Users
    Public Function UpdateAdminUsers(ByVal oAdminPermissions As AdminPermissions) As Boolean
        Try
            ValidateAdminRights()

            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX
            Dim i As Integer

            If Not IsNothing(Me.Server.CSCClient) Then
                ' The whole list goes in one request: for each entry the user name, the Admin flag
                ' and the Export flag, with no count in front, so an empty collection sends the
                ' command alone. CallBothServerKmsvr routes it to both targets.
                ar.AddString("SaveServerUsers")
                For i = 0 To oAdminPermissions.Count - 1
                    ar.AddString(oAdminPermissions.Item(i).UserName)
                    ar.AddBool(oAdminPermissions.Item(i).Admin)
                    ar.AddBool(oAdminPermissions.Item(i).Export)
                Next
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.CallBothServerKmsvr))
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function GetAdminPermissions() As AdminPermissions
        Try
            ValidateAdminRights()

            Dim oAdminPermissions As New AdminPermissions
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            If Not IsNothing(Me.Server.CSCClient) Then
                ' The command is GetAdminExportUsers, and its reply fills the same collection type
                ' that UpdateAdminUsers writes back.
                ar.AddString("GetAdminExportUsers")
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))
                If Not IsNothing(arReturn) Then oAdminPermissions.Load(arReturn)
                Return oAdminPermissions
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function RemoveAdminUsers(ByVal UserName As String) As Boolean
        Try
            ValidateAdminRights()

            Dim bReturn As Boolean
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            bReturn = False
            ' Refuses to remove the logged-on user, comparing upper-cased, trimmed names, so "
            ' Admin " matches ADMIN. The refusal is thrown inside the Try and reaches the caller
            ' rethrown with the same message. A Nothing UserName fails at ToUpper and comes back
            ' the same way.
            If UserName.ToUpper.Trim = Me.Server.LoggedOnUser.ToUpper.Trim Then
                Throw New Exception("The Currently logged on user cannot delete itself from the Admin users")
            End If

            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddString("RemoveAdminUsers")
                ar.AddString(UserName)
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.CallBothServerKmsvr))
                ' The Boolean result comes from the reply, and no reply gives False.
                If Not IsNothing(arReturn) Then bReturn = arReturn.GetBool
                Return bReturn
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' No admin check is made here. Sends the export XML, then for each file its name, modified
    ''' date and bytes, with no count in front, all to ServerCall. It returns True once Call returns
    ''' and rethrows any failure as a plain Exception.
    ''' </summary>
    Public Function Export(ByVal ExportObj As Export) As Boolean
        Try
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX
            Dim i As Integer

            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddString("Export")
                ar.AddString(ExportObj.Xml)
                For i = 0 To ExportObj.Count - 1
                    ar.AddString(ExportObj.Item(i).FileName)
                    ar.AddDateTime(ExportObj.Item(i).ModifiedDate)
                    ar.AddByteArray(ExportObj.Item(i).FileBytes)
                Next
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.ServerCall))
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetServerList() As ServerList
        Try
            ValidateAdminRights()

            Dim oServerList As New ServerList
            Dim arReturn As New ArchiveX
            Dim ar As New ArchiveX

            ' Reply loads into ServerList, whose items the example reads by Name and Port; without
            ' a client the result is Nothing.
            If Not IsNothing(Me.Server.CSCClient) Then
                ar.AddString("GetServerList")
                ar.Update()
                arReturn = Server.CSCClient.Call(ar, CShort(CallApp.KmsvrCall))
                If Not IsNothing(arReturn) Then oServerList.Load(arReturn)
                Return oServerList
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
