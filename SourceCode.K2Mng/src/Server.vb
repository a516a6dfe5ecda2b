' Holds one server's connection and the settings a manager tool reads and writes. A
' SourceCode.K2CSC Client connects, and each request is an ArchiveX naming the server operation as
' a string, sent through CSCClient.Call. Login must come first, because it stores the client that
' the load, save and ValidateAdmin methods send through; the three load methods do nothing while
' no client is set. Load/Save and LoadLight/SaveLight read and write fields in one fixed order,
' and some fields appear only from a given archive version, so each pair must change together.
' Errors are rethrown as a plain Exception carrying only the original message.
Imports System
Imports System.Web.Services
Imports System.ComponentModel
Imports SourceCode.K2CSC

<Serializable()> public class Server
#Region "Declarations"
    ''' <summary>
    ''' Defaults to 1 until a loaded archive supplies the value; written as Int32 first in both Save
    ''' and SaveLight.
    ''' </summary>
    Private m_ServerID As Integer = 1
    Private m_Name As String = ""
    ''' <summary>
    ''' Kept as text although Login takes an Integer port, which VB converts on assignment.
    ''' </summary>
    Private m_Port As String = ""
    ''' <summary>
    ''' Filled only by LoadServerSettingsLight from the reply's trailing fields and exposed
    ''' read-only.
    ''' </summary>
    Private m_AdminRights As Boolean = False
    Private m_LoggedOnUser As String = ""
    ' -------- 
    Private m_DBServer As String = ""
    Private m_DBName As String = ""
    Private m_DBUser As String = ""
    Private m_DBPassword As String = ""
    Private m_DBUseWinAuth As Boolean = False
    ' --------               
    Private m_LogDBServer As String = ""
    Private m_LogDBName As String = ""
    Private m_LogDBUser As String = ""
    Private m_LogDBPassword As String = ""
    Private m_LogDBUseWinAuth As Boolean = False
    ' --------
    Private m_CSCClient As Client
    Private m_AllowAnonymous As Boolean = False
    Private m_UMName As String = ""
    Private m_UMAssembly As String = ""
    Private m_UMType As String = ""
    Private m_UMData As String = ""
    ''' <summary>
    ''' Defaults to True; only archives of version 4 or later carry this flag, so older replies
    ''' leave the default in place.
    ''' </summary>
    Private m_ManagedUsersEnableForWorklist As Boolean = True
    ' --------
    Private m_ThreadPooling As String = ""
    ''' <summary>
    ''' Held as Integer but travels as Int16 in the archive, so a value must fit in -32768..32767 to
    ''' be saved.
    ''' </summary>
    Private m_ThreadPoolingCount As Integer = 0
    Private m_LogThreadPoolingPriority As String = ""
    Private m_LogThreadPoolingCount As Integer = 0
    ' --------
    Private m_FrameworkVersion As String = ""
    ' --------
    Private m_Trace As Boolean = False
    Private m_TraceFile As String = ""
    ''' <summary>
    ''' Present only in version 2 and later archives, written as Int32 after the trace fields.
    ''' </summary>
    Private m_IPCRetryCount As Integer = 0
    Private m_IPCRetryInterval As Integer = 0

    ' --------
    Private m_LicenseKey As String
    ''' <summary>
    ''' Set by LoadServerInfo from the server's license byte, which is one above this enum's value
    ''' (byte 1 gives Users = 0).
    ''' </summary>
    Private m_LicenseType As LICENSETYPEENUM
    Private m_SystemKey As String = ""
    ''' <summary>
    ''' Of this field, m_NumberofProcessors and m_ServerExpiryDate, LoadServerInfo reads only the
    ''' one matching the license type; the other two keep earlier values.
    ''' </summary>
    Private m_NumberofUsers As Integer
    Private m_NumberofProcessors As Byte
    Private m_ServerExpiryDate As Date
    ''' <summary>
    ''' Comma-separated byte values: the text form LoadServerInfo builds and SaveServerInfo splits
    ''' back into bytes.
    ''' </summary>
    Private m_CPUConfig As String
#End Region

    ' ---------------------------------------------------------------
    ' Login to the server using the given server name and port number
    ' ---------------------------------------------------------------
#Region "Methods"
    ''' <summary>
    ''' Connects with an empty connection string, remembers the client, name and port, then pulls
    ''' the light settings so AdminRights and LoggedOnUser are filled. Returns True on success and
    ''' throws otherwise, so it never returns False.
    ''' </summary>
    Public Function Login(ByVal ServerName As String, ByVal Port As Integer) As Boolean

        Try

            Dim oK2Client As Client = New Client("K2CSC")
            Dim ar As ArchiveX = New ArchiveX
            ar = oK2Client.Connect(ServerName, Port, "")

            ' The client must be stored before LoadServerSettingsLight runs, since that method
            ' sends nothing while CSCClient is Nothing.
            m_CSCClient = oK2Client
            m_Name = ServerName
            m_Port = Port

            LoadServerSettingsLight()

            Return True

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Same steps as the two-argument Login, but passes ConStr to Connect instead of an empty
    ''' string.
    ''' </summary>
    Public Function Login(ByVal ServerName As String, ByVal Port As Integer, ByVal ConStr As String) As Boolean

        Try

            Dim oK2Client As Client = New Client("K2CSC")
            Dim ar As ArchiveX = New ArchiveX
            ar = oK2Client.Connect(ServerName, Port, ConStr)

            m_CSCClient = oK2Client
            m_Name = ServerName
            m_Port = Port

            LoadServerSettingsLight()

            Return True

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    ' ----------------------
    ' Logout of the K2 Server
    ' ----------------------
    Public Sub Logout()

        Try
            ' Calling Logout before Login does nothing, because there is no client to close.
            If Not (IsNothing(m_CSCClient)) Then
                m_CSCClient.Close()

            End If


        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Sub
 
#End Region
#Region "Properties"
    Public ReadOnly Property AdminRights() As Boolean
        Get
            ' False until LoadServerSettingsLight has run after Login; nothing else sets it.
            Return m_AdminRights
        End Get
    End Property
 
    Public ReadOnly Property LoggedOnUser() As String
        Get
            ' Empty until LoadServerSettingsLight has run after Login.
            Return m_LoggedOnUser
        End Get
    End Property

    ''' <summary>
    ''' Asks the server whether the logged-on user may administer it. The reply holds a Boolean and
    ''' then a string. On False the method throws, using the string as the user name in the message
    ''' when it is non-empty, so a normal return is always True. A missing reply counts as a refusal
    ''' and gives the generic message.
    ''' </summary>
    Friend Function ValidateAdmin() As Boolean
        Try
            Dim ar As ArchiveX = New ArchiveX
            Dim bValid As Boolean = False
            Dim ArcKManager As ArchiveX
            Dim sFailureReason As String = ""

            ArcKManager = New ArchiveX

            ' Unlike the load requests, this request carries no version header.
            ar.AddString("ValidateAdmin")
            ar.Update()

            ArcKManager = Me.CSCClient.Call(ar, CShort(K2Manager.CallApp.KmsvrCall))

            If (ArcKManager Is Nothing) = False Then
                bValid = ArcKManager.GetBool()
                sFailureReason = ArcKManager.GetString()
            End If

            If (bValid = False) Then
                If (sFailureReason.Length = 0) Then
                    Throw New System.Exception("The User does not have the necessary rights to perform this action, please contact your Administrator")
                Else
                    Throw New System.Exception(sFailureReason & " does not have the necessary rights to perform this action, please contact your Administrator")
                End If


            End If

            Return (bValid)

        Catch ex As Exception

            Throw New System.Exception(ex.Message)
        End Try

    End Function

#End Region
    ' ---------------------------------------------
    ' Properties relating to Server Settings
    ' ---------------------------------------------
#Region "Server Object Properties"
    ' ---------------------------------------------------------
    Public Property ServerID() As Integer
        Get
            Return (m_ServerID)

        End Get
        Set(ByVal Value As Integer)
            m_ServerID = Value
        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property Port() As String
        Get
            Return (m_Port)

        End Get
        Set(ByVal Value As String)
            m_Port = Value

        End Set
    End Property
    ' ---------------------------------------------------------
    Public Property CSCClient() As Client
        Get
            ' Setting a new client here skips Login, so the cached settings still describe the
            ' earlier server until a load method runs.
            Return (m_CscClient)

        End Get
        Set(ByVal Value As Client)
            m_CSCClient = Value
        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property Name() As String
        Get
            Return (m_Name)

        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property DBServer() As String
        Get
            Return (m_DBServer)

        End Get
        Set(ByVal Value As String)
            m_DBServer = Value
        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property DBName() As String
        Get
            Return (m_DBName)

        End Get
        Set(ByVal Value As String)
            m_DBName = Value
        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property DBUser() As Object
        Get
            Return (m_DBUser)

        End Get
        Set(ByVal Value As Object)
            ' Typed Object but stored in a String field, so a value set here is converted to
            ' String on assignment. DBPassword, LogDBUser and LogDBPassword behave the same way.
            m_DBUser = Value
        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property DBPassword() As Object
        Get
            Return (m_DBPassword)

        End Get
        Set(ByVal Value As Object)
            m_DBPassword = Value
        End Set
    End Property
    ' ---------------------------------------------------------

    Public Property DBUseWinAuth() As Boolean
        Get
            Return (m_DBUseWinAuth)

        End Get
        Set(ByVal Value As Boolean)
            m_DBUseWinAuth = Value
        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property LogDBServer() As String
        Get
            Return (m_LogDBServer)

        End Get
        Set(ByVal Value As String)
            m_LogDBServer = Value
        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property LogDBName() As String
        Get
            Return (m_LogDBName)

        End Get
        Set(ByVal Value As String)
            m_LogDBName = Value
        End Set
    End Property
    ' ---------------------------------------------------------
    Public Property LogDBUser() As Object
        Get
            Return (m_LogDBUser)

        End Get
        Set(ByVal Value As Object)
            m_LogDBUser = Value
        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property LogDBPassword() As Object
        Get
            Return (m_LogDBPassword)

        End Get
        Set(ByVal Value As Object)
            m_LogDBPassword = Value
        End Set
    End Property
    ' ---------------------------------------------------------

    Public Property LogDBUseWinAuth() As Boolean
        Get
            Return (m_LogDBUseWinAuth)

        End Get
        Set(ByVal Value As Boolean)
            m_LogDBUseWinAuth = Value
        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property AllowAnonymous() As Boolean
        Get
            Return m_AllowAnonymous
        End Get
        Set(ByVal Value As Boolean)
            m_AllowAnonymous = Value
        End Set
    End Property
    ' ---------------------------------------------------------
    Public Property UMName() As String
        Get
            Return m_UMName
        End Get
        Set(ByVal Value As String)
            m_UMName = Value
        End Set
    End Property
    ' ---------------------------------------------------------
    Public Property UMAssembly() As String
        Get
            Return m_UMAssembly
        End Get
        Set(ByVal Value As String)
            m_UMAssembly = Value
        End Set
    End Property
    ' ---------------------------------------------------------
    Public Property UMType() As String
        Get
            Return m_UMType
        End Get
        Set(ByVal Value As String)
            m_UMType = Value
        End Set
    End Property
    ' ---------------------------------------------------------
    Public Property UMData() As String
        Get
            Return m_UMData
        End Get
        Set(ByVal Value As String)
            m_UMData = Value
        End Set
    End Property
    ' ---------------------------------------------------------
    Public Property ThreadPooling() As String
        Get
            Return (m_ThreadPooling)

        End Get
        Set(ByVal Value As String)
            m_ThreadPooling = Value

        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property ThreadPoolingCount() As Integer
        Get
            Return (m_ThreadPoolingCount)

        End Get
        Set(ByVal Value As Integer)
            m_ThreadPoolingCount = Value

        End Set
    End Property
    ' ---------------------------------------------------------
    Public Property LogThreadPoolingPriority() As String
        Get
            Return (m_LogThreadPoolingPriority)

        End Get
        Set(ByVal Value As String)
            m_LogThreadPoolingPriority = Value

        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property LogThreadPoolingCount() As Integer
        Get
            Return (m_LogThreadPoolingCount)

        End Get
        Set(ByVal Value As Integer)
            m_LogThreadPoolingCount = Value

        End Set
    End Property
    ' ---------------------------------------------------------
    Public Property FrameworkVersion() As String
        Get
            Return (m_FrameworkVersion)

        End Get
        Set(ByVal Value As String)
            m_FrameworkVersion = Value

        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property Trace() As Boolean
        Get
            Return (m_Trace)

        End Get
        Set(ByVal Value As Boolean)
            m_Trace = Value

        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property TraceFile() As String
        Get
            Return (m_TraceFile)

        End Get
        Set(ByVal Value As String)
            m_TraceFile = Value

        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property IPCRetryCount() As Integer
        Get
            Return (m_IPCRetryCount)

        End Get
        Set(ByVal Value As Integer)
            m_IPCRetryCount = Value

        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property IPCRetryInterval() As Integer
        Get
            Return (m_IPCRetryInterval)

        End Get
        Set(ByVal Value As Integer)
            m_IPCRetryInterval = Value

        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property LicenseKey() As String
        Get
            Return (m_LicenseKey)

        End Get
        Set(ByVal Value As String)
            m_LicenseKey = Value

        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property SystemKey() As String
        Get
            Return (m_SystemKey)

        End Get
        Set(ByVal Value As String)
            m_SystemKey = Value

        End Set
    End Property

    ' ---------------------------------------------------------
    Public Enum LICENSETYPEENUM
        ''' <summary>
        ''' These are the stored values; the server sends codes 1, 2 and 3, which LoadServerInfo
        ''' maps to them.
        ''' </summary>
        Users = 0
        CPU = 1
        Evaluation = 2

    End Enum
    ' ---------------------------------------------------------
    Public Property LicenseType() As LICENSETYPEENUM
        Get
            Return (m_LicenseType)

        End Get
        Set(ByVal Value As LICENSETYPEENUM)
            m_LicenseType = Value

        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property NumberofUsers() As Integer
        Get
            Return (m_NumberofUsers)

        End Get
        Set(ByVal Value As Integer)
            m_NumberofUsers = Value

        End Set
    End Property
    ' ---------------------------------------------------------
    Public Property NumberofProcessors() As Byte
        Get
            Return (m_NumberofProcessors)

        End Get
        Set(ByVal Value As Byte)
            m_NumberofProcessors = Value

        End Set
    End Property
    ' ---------------------------------------------------------
    Public Property ServerExpiryDate() As Date
        Get
            Return (m_ServerExpiryDate)

        End Get
        Set(ByVal Value As Date)
            m_ServerExpiryDate = Value

        End Set
    End Property
    ' ---------------------------------------------------------
    Public Property CPUConfig() As String
        Get
            Return (m_CPUConfig)

        End Get
        Set(ByVal Value As String)
            m_CPUConfig = Value

        End Set
    End Property
    ' ---------------------------------------------------------
    Public Property ManagedUsersEnableForWorklist() As Boolean
        Get
            Return m_ManagedUsersEnableForWorklist
        End Get
        Set(ByVal Value As Boolean)
            m_ManagedUsersEnableForWorklist = Value
        End Set
    End Property
#End Region
    ' -----------------------------------------------------------------
    ' Friend Procedures to Save / Load Server Settings with the server
    ' -----------------------------------------------------------------
#Region "Server Object Friend Methods"
    ' --------------------------------------------------------------------
    Friend Sub Save(ByVal ar As ArchiveX)
        ' Writes the full settings in the exact order Load reads them: id, name, port, the DB
        ' block, the log DB block, the user-manager block, then the version-gated extras. Example:
        ' a version 1 archive leaves out both WinAuth flags and the two IPC retry values but
        ' includes the thread pooling and trace fields.
        Try

            ar.AddInt32(m_ServerID)
            ar.AddString(m_Name)
            ar.AddString(m_Port)

            ' DB lines
            ar.AddString(m_DBServer)
            ar.AddString(m_DBName)
            ar.AddString(m_DBUser)
            ar.AddString(m_DBPassword)
            ' The WinAuth flag sits right after its block's password, so Load must test the same
            ' version at the same spot.
            If Convert.ToInt32(ar.Version) >= 2 Then
                ar.AddBool(Me.m_DBUseWinAuth)
            End If

            ' LogDB lines
            ar.AddString(m_LogDBServer)
            ar.AddString(m_LogDBName)
            ar.AddString(m_LogDBUser)
            ar.AddString(m_LogDBPassword)
            If Convert.ToInt32(ar.Version) >= 2 Then
                ar.AddBool(Me.m_LogDBUseWinAuth)
            End If

            ' UM lines
            ar.AddBool(m_AllowAnonymous)
            ar.AddString(m_UMName)
            ar.AddString(m_UMAssembly)
            ar.AddString(m_UMType)
            ar.AddString(m_UMData)

            ' Version 1 adds the thread pooling, framework and trace settings; a version 0 archive
            ' stops after UMData.
            If (Convert.ToInt32(ar.Version) >= 1) Then

                ar.AddString(m_ThreadPooling)
                ' The Integer count is narrowed to Int16 here and widened back by Load.
                ar.AddInt16(CType(m_ThreadPoolingCount, Int16))

                ar.AddString(m_LogThreadPoolingPriority)
                ar.AddInt16(CType(m_LogThreadPoolingCount, Int16))

                ar.AddString(m_FrameworkVersion)
                ar.AddBool(m_Trace)
                ar.AddString(m_TraceFile)

            End If
            ' Version 2 appends the IPC retry values last, after the trace fields.
            If Convert.ToInt32(ar.Version) >= 2 Then
                ar.AddInt32(m_IPCRetryCount)
                ar.AddInt32(m_IPCRetryInterval)
            End If


        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Writes the subset LoadLight reads back: id, name, port and the user-manager fields, plus the
    ''' worklist flag from version 4.
    ''' </summary>
    Friend Sub SaveLight(ByVal ar As ArchiveX)
        Try

            ar.AddInt32(m_ServerID)
            ar.AddString(m_Name)
            ar.AddString(m_Port)

            ar.AddBool(m_AllowAnonymous)
            ar.AddString(m_UMName)
            ar.AddString(m_UMAssembly)
            ar.AddString(m_UMType)
            ar.AddString(m_UMData)
            If (Convert.ToInt32(ar.Version) >= 4) Then
                ar.AddBool(m_ManagedUsersEnableForWorklist)
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Sends a port, a license key and a CPU list with call code 2, the same code LoadServerInfo
    ''' uses. CPUConfig is a comma list such as "2,4", sent as bytes 2 and 4; a value without commas
    ''' such as "3" is sent as one byte. Each piece must convert to a number from 0 to 255, or the
    ''' conversion throws. With no client nothing is sent, and the function falls through and
    ''' returns False.
    ''' </summary>
    Public Function SaveServerInfo(ByVal Port As Integer, ByVal LicenseKey As String, ByVal CPUConfig As String) As Boolean
        Try
            Dim ar As ArchiveX = New ArchiveX
            Dim arcKManager As ArchiveX = New ArchiveX
            If Not (IsNothing(Me.CSCClient)) Then

                arcKManager.AddString("SaveServerInfo")
                arcKManager.AddInt32(Port)
                arcKManager.AddString(LicenseKey)
                Dim i As Int16
                Dim st() As String = CPUConfig.Split(CType(",", Char))
                ' InStr returns the position of the comma, and any nonzero position counts as
                ' True.
                If InStr(CPUConfig, ",") Then
                    For i = 0 To st.GetUpperBound(0)
                        arcKManager.AddByte(CType(st.GetValue(i), Byte))
                    Next i
                Else
                    arcKManager.AddByte(CType(CPUConfig, Byte))

                End If

                ' Update follows the last added field and comes before Call, as in every request
                ' in this class.
                arcKManager.Update()

                ar = Me.CSCClient.Call(arcKManager, 2)

                Return (True)

            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function
    ''' <summary>
    ''' Mirrors SaveLight field for field. Skipping or adding a read would shift every later value,
    ''' which matters because LoadServerSettingsLight reads two more fields straight after this.
    ''' </summary>
    Friend Sub LoadLight(ByVal ar As ArchiveX)
        Try

            m_ServerID = ar.GetInt32()
            m_Name = ar.GetString()
            m_Port = ar.GetString()

            m_AllowAnonymous = ar.GetBool()
            m_UMName = ar.GetString()
            m_UMAssembly = ar.GetString()
            m_UMType = ar.GetString()
            m_UMData = ar.GetString()

            If (Convert.ToInt32(ar.Version) >= 4) Then
                m_ManagedUsersEnableForWorklist = ar.GetBool()
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Sub
    ' -------------------------------------------------------------------
    Friend Sub Load(ByVal ar As ArchiveX)
        ' Reads in the same order and with the same version tests as Save. A field added to one
        ' method must go in the same position in the other, or every later value is read from the
        ' wrong place.
        Try

            m_ServerID = ar.GetInt32()
            m_Name = ar.GetString()
            m_Port = ar.GetString()

            ' DB lines
            m_DBServer = ar.GetString()
            m_DBName = ar.GetString()
            m_DBUser = ar.GetString()
            m_DBPassword = ar.GetString()
            If Convert.ToInt32(ar.Version) >= 2 Then
                Me.m_DBUseWinAuth = ar.GetBool()
            End If

            'LogDB Lines
            m_LogDBServer = ar.GetString()
            m_LogDBName = ar.GetString()
            m_LogDBUser = ar.GetString()
            m_LogDBPassword = ar.GetString()
            If Convert.ToInt32(ar.Version) >= 2 Then
                Me.m_LogDBUseWinAuth = ar.GetBool()
            End If

            'UM Lines
            m_AllowAnonymous = ar.GetBool()
            m_UMName = ar.GetString()
            m_UMAssembly = ar.GetString()
            m_UMType = ar.GetString()
            m_UMData = ar.GetString()

            If (Convert.ToInt32(ar.Version) >= 1) Then

                m_ThreadPooling = ar.GetString()
                m_ThreadPoolingCount = ar.GetInt16()

                m_LogThreadPoolingPriority = ar.GetString()
                m_LogThreadPoolingCount = ar.GetInt16()

                m_FrameworkVersion = ar.GetString()
                m_Trace = ar.GetBool()
                m_TraceFile = ar.GetString()

            End If
            If Convert.ToInt32(ar.Version) >= 2 Then
                m_IPCRetryCount = ar.GetInt32()
                m_IPCRetryInterval = ar.GetInt32()
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Requests the light settings, tagging the request with the client's version. The reply
    ''' carries the LoadLight fields followed by the admin flag and the logged-on user name. Nothing
    ''' changes without a client or when the reply is Nothing. Declared without a return type, so it
    ''' returns Nothing as Object.
    ''' </summary>
    Public Function LoadServerSettingsLight()
        Try
            Dim ar As ArchiveX = New ArchiveX
            Dim ArKManager As ArchiveX = New ArchiveX
            If Not (IsNothing(Me.CSCClient)) Then

                ArKManager.AddVersion(Me.CSCClient.Version)
                ArKManager.AddString("GetServerSettingsLight")
                ArKManager.Update()
                ar = Me.CSCClient.Call(ArKManager, CShort(K2Manager.CallApp.KmsvrCall))
                If Not (IsNothing(ar)) Then
                    Me.LoadLight(ar)
                    ' These two reads are correct only if LoadLight has consumed exactly its own
                    ' fields first.
                    m_AdminRights = ar.GetBool()
                    m_LoggedOnUser = ar.GetString()
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Requests the full settings and hands the reply to Load. Nothing changes when there is no
    ''' client or no reply.
    ''' </summary>
    Public Function LoadServerSettings()
        Try
            Dim ar As ArchiveX = New ArchiveX
            Dim ArKManager As ArchiveX = New ArchiveX
            If Not (IsNothing(Me.CSCClient)) Then

                ArKManager.AddVersion(Me.CSCClient.Version)
                ArKManager.AddString("GetServerSettings")
                ArKManager.Update()
                ar = Me.CSCClient.Call(ArKManager, CShort(K2Manager.CallApp.KmsvrCall))
                If Not (IsNothing(ar)) Then

                    Me.Load(ar)

                End If

            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try
    End Function
    ''' <summary>
    ''' Reads license and CPU data with call code 2. The reply holds, in order: an Int32 read into
    ''' k2Version, the license key, the system key only when the client version is 2 or more, a
    ''' license type byte, one value that depends on that type, and then CPU bytes up to the end of
    ''' the archive.
    ''' </summary>
    Public Function LoadServerInfo()

        Try
            Dim sCPUConfig As String
            Dim k2Version As Integer
            Dim ar As ArchiveX = New ArchiveX
            Dim arcKManager As ArchiveX = New ArchiveX
            sCPUConfig = ""
            If Not (IsNothing(Me.CSCClient)) Then

                arcKManager.AddVersion(Me.CSCClient.Version)
                arcKManager.AddString("GetServerInfo")
                arcKManager.Update()
                ar = Me.CSCClient.Call(arcKManager, 2)

                If Not (IsNothing(ar)) Then

                    k2Version = ar.GetInt32()
                    Me.LicenseKey = ar.GetString()
                    If Convert.ToInt32(Me.CSCClient.Version) >= CType(2, Int32) Then Me.SystemKey = ar.GetString()

                    ' Server codes are one above the enum. Code 1 gives Users and reads an Int32
                    ' user count, code 2 gives CPU and reads a processor byte, and code 3 gives
                    ' Evaluation and reads an expiry date. Any other code leaves LicenseType and
                    ' these values unchanged.
                    Select Case ar.GetByte()
                        Case 1
                            Me.LicenseType = Server.LICENSETYPEENUM.Users
                            Me.NumberofUsers = ar.GetInt32()
                        Case 2
                            Me.LicenseType = Server.LICENSETYPEENUM.CPU
                            Me.NumberofProcessors = ar.GetByte()
                        Case 3
                            Me.LicenseType = Server.LICENSETYPEENUM.Evaluation
                            Me.ServerExpiryDate = ar.GetDateTime()
                        Case Else

                    End Select

                    ' Every remaining byte is a CPU entry. With bytes 2 and 4 left, the loop
                    ' builds "2,4,"; with none left, the string stays empty.
                    Do Until (ar.Position >= ar.Size)

                        sCPUConfig = sCPUConfig & CStr(ar.GetByte()) & ","

                    Loop
                    ' Drops the final comma, so "2,4," becomes "2,4", the form SaveServerInfo
                    ' splits.
                    If sCPUConfig.Trim.EndsWith(",") Then

                        sCPUConfig = Left(sCPUConfig.Trim, sCPUConfig.Length - 1)

                    End If

                    Me.CPUConfig = sCPUConfig.Trim

                End If
            End If


        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function
#End Region
End Class
