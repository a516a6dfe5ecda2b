' Models error log entries and error profiles that are read from an ArchiveX stream. ErrorLogItem
' stores its core fields in the archive, with ObjectID present only when the archive version is 2
' or higher. Afterwards it can fetch its code item and IPC error details from a manager object
' through late-bound calls. ErrorLog and ErrorProfiles each read a 32-bit count and append that
' many records. ErrorProfile stores a name, a process set, two dates with their use flags and ten
' Boolean switches in a fixed layout. Each Save and Load pair must keep an identical field order.
Imports System.Resources

''' <summary>
''' One logged error: archived core fields plus detail objects fetched later on request.
''' </summary>
<Serializable()> _
Public Class ErrorLogItem

#Region " Class Member Declarations "
    ''' <summary>
    ''' These IDs are archived as Int64. CodeID selects the CodeItem that LoadCodeItem fetches.
    ''' </summary>
    Private m_ID, m_TypeID, m_CodeID, m_ProcInstId As Long
    Private m_TypeDescription, m_Description, m_ProcName, m_ErrorItemName As String
    ''' <summary>
    ''' Archived through AddDateTime and GetDateTime, whose encoding belongs to ArchiveX.
    ''' </summary>
    Private m_ErrorDate As DateTime
    ''' <summary>
    ''' m_CodeItem, m_IPCErrorDetails and m_IPCReturnErrorDetails are not written by Save. They are
    ''' filled only by the Load methods below that take a manager object.
    ''' </summary>
    Private m_CodeItem As CodeItem
    Private m_IPCErrorDetails As IPCErrorDetails
    Private m_IPCReturnErrorDetails As IPCReturnErrorDetails
    ''' <summary>
    ''' Archived only for version 2 and later; otherwise it stays 0, which also makes
    ''' LoadIPCErrorDetails do nothing.
    ''' </summary>
    Private m_ObjectID As Long
#End Region 'Class Member Declarations

#Region "Properties"

    Public Property ID() As Long
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Long)
            m_ID = Value
        End Set
    End Property

    Public Property TypeID() As Long
        Get
            Return m_TypeID
        End Get
        Set(ByVal Value As Long)
            m_TypeID = Value
        End Set
    End Property

    Public Property TypeDescription() As String
        Get
            Return m_TypeDescription
        End Get
        Set(ByVal Value As String)
            m_TypeDescription = Value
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

    Public Property ErrorDate() As DateTime
        Get
            Return m_ErrorDate
        End Get
        Set(ByVal Value As DateTime)
            m_ErrorDate = Value
        End Set
    End Property

    Public Property ProcessName() As String
        Get
            Return m_ProcName
        End Get
        Set(ByVal Value As String)
            m_ProcName = Value
        End Set
    End Property

    Public Property ErrorItemName() As String
        Get
            Return m_ErrorItemName
        End Get
        Set(ByVal Value As String)
            m_ErrorItemName = Value
        End Set
    End Property

    Public Property CodeID() As Long
        Get
            Return m_CodeID
        End Get
        Set(ByVal Value As Long)
            m_CodeID = Value
        End Set
    End Property

    Public Property ProcInstID() As Long
        Get
            Return m_ProcInstId
        End Get
        Set(ByVal Value As Long)
            m_ProcInstId = Value
        End Set
    End Property

    Public Property Code() As CodeItem
        Get
            Return m_CodeItem
        End Get
        Set(ByVal Value As CodeItem)
            m_CodeItem = Value
        End Set
    End Property

    Public Property ObjectID() As Long
        Get
            Return m_ObjectID
        End Get
        Set(ByVal Value As Long)
            m_ObjectID = Value
        End Set
    End Property

    Public Property IPCErrorDetails() As IPCErrorDetails
        Get
            Return m_IPCErrorDetails
        End Get
        Set(ByVal Value As IPCErrorDetails)
            m_IPCErrorDetails = Value
        End Set
    End Property

    Public Property IPCReturnErrorDetails() As IPCReturnErrorDetails
        Get
            Return m_IPCReturnErrorDetails
        End Get
        Set(ByVal Value As IPCReturnErrorDetails)
            m_IPCReturnErrorDetails = Value
        End Set
    End Property

#End Region 'Properties

#Region "Public Methods"
    ''' <summary>
    ''' oK2Manager is typed Object, so GetIPCErrorDetails is resolved at run time. A manager without
    ''' that member raises an exception, which is rethrown here with only its message.
    ''' </summary>
    Public Sub LoadIPCErrorDetails(ByVal oK2Manager As Object)
        Dim oIPCErrorDetails As IPCErrorDetails
        Dim Ex As Exception

        Try
            ' Only positive object IDs trigger a lookup; 0, as left by a version 1 archive, skips
            ' it.
            If Me.m_ObjectID > 0 Then
                oIPCErrorDetails = New IPCErrorDetails

                ' The manager's return value is converted to IPCErrorDetails on assignment. A
                ' reply of another type fails the conversion and is rethrown below.
                oIPCErrorDetails = oK2Manager.GetIPCErrorDetails(Me.m_ObjectID)

                ' A Nothing reply leaves any earlier details in place instead of clearing them.
                If Not IsNothing(oIPCErrorDetails) Then
                    m_IPCErrorDetails = oIPCErrorDetails
                End If

            End If

        Catch Ex
            ' Rethrowing keeps only the message, so callers cannot tell a lookup failure from a
            ' conversion failure by exception type.
            Throw New System.Exception(Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Late-bound like LoadIPCErrorDetails. It runs only for a positive ID, asks the manager for
    ''' GetIPCReturnErrorDetails with m_ObjectID, and keeps the previous value when the manager
    ''' returns Nothing.
    ''' </summary>
    Public Sub LoadIPCReturnErrorDetails(ByVal oK2Manager As Object)
        Dim oIPCReturnErrorDetails As IPCReturnErrorDetails
        Dim Ex As Exception

        Try
            If Me.m_ID > 0 Then
                oIPCReturnErrorDetails = New IPCReturnErrorDetails

                oIPCReturnErrorDetails = oK2Manager.GetIPCReturnErrorDetails(Me.m_ObjectID)

                If Not IsNothing(oIPCReturnErrorDetails) Then
                    m_IPCReturnErrorDetails = oIPCReturnErrorDetails
                End If

            End If

        Catch Ex
            Throw New System.Exception(Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the CodeItem whose ID is m_CodeID through the late-bound manager. It runs only when
    ''' this entry has a positive ID and replaces m_CodeItem only with a non-Nothing result.
    ''' </summary>
    Public Sub LoadCodeItem(ByVal oK2Manager As Object)
        Dim oCodeItem As CodeItem
        Dim Ex As Exception

        Try
            If Me.m_ID > 0 Then
                oCodeItem = New CodeItem

                oCodeItem = oK2Manager.GetCodeItem(Me.m_CodeID)

                If Not IsNothing(oCodeItem) Then
                    m_CodeItem = oCodeItem
                End If

            End If

        Catch Ex
            Throw New System.Exception(Ex.Message)
        End Try
    End Sub

#End Region 'Public Methods

#Region "Friend Methods - do not require access outside of the namespace"

    ''' <summary>
    ''' Nine fields are always written. A tenth, ObjectID, is added only when ar.Version converts to
    ''' 2 or more, so the reader must see the same version for record lengths to agree.
    ''' </summary>
    Friend Sub Save(ByVal ar As ArchiveX)
        Try
            ar.AddInt64(m_ID)
            ar.AddInt64(m_TypeID)
            ar.AddString(m_TypeDescription)
            ar.AddString(m_Description)
            ar.AddDateTime(m_ErrorDate)
            ar.AddString(m_ProcName)
            ar.AddString(m_ErrorItemName)
            ar.AddInt64(m_CodeID)
            ar.AddInt64(m_ProcInstId)

            ' Example: a version 1 archive writes nine fields, and Load, also seeing version 1,
            ' reads nine and leaves ObjectID at 0. Version 2 writes and reads ten.
            If CType(ar.Version, Integer) >= 2 Then
                'Save Object ID
                ar.AddInt64(m_ObjectID)
            End If

        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors Save's order exactly, including the version test, so a record produced by Save is
    ''' consumed completely before the next record starts.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Try
            m_ID = ar.GetInt64
            m_TypeID = ar.GetInt64
            m_TypeDescription = ar.GetString
            m_Description = ar.GetString
            m_ErrorDate = ar.GetDateTime
            m_ProcName = ar.GetString
            m_ErrorItemName = ar.GetString
            m_CodeID = ar.GetInt64
            m_ProcInstId = ar.GetInt64

            ' Uses the same CType(ar.Version, Integer) test as Save. Changing one threshold
            ' without the other misaligns every following record.
            If CType(ar.Version, Integer) >= 2 Then
                'Copy Object ID
                m_ObjectID = ar.GetInt64
            End If

        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Sub

#End Region 'Friend Methods - do not require access outside of the namespace

End Class


''' <summary>
''' Collection of error log entries, filled from an archive by Load. The GetErrorLogs web
''' method returns it as XML, whose serializer adds each item through Add(Object).
''' </summary>
<Serializable(), System.Xml.Serialization.XmlInclude(GetType(ErrorLogItem))> _
Public Class ErrorLog
    Implements System.Collections.IEnumerable

#Region " Class Member Declarations "

    ''' <summary>
    ''' No constructor is declared, so the implicit public parameterless one exists, which XML
    ''' serialization needs to create the collection before calling Add.
    ''' </summary>
    Friend m_Items As New ArrayList
#End Region 'Class Member Declarations

#Region "Collection Specific - boilerplate"

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator
    End Function

    ''' <summary>
    ''' Zero-based; an out-of-range index throws from the ArrayList.
    ''' </summary>
    Public ReadOnly Property Item(ByVal index As Integer) As ErrorLogItem
        Get
            Return CType(m_Items(index), ErrorLogItem)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    ''' <summary>
    ''' Nothing checks the argument's type, so Item's cast fails for any stored element that is not
    ''' an ErrorLogItem.
    ''' </summary>
    Public Function Add(ByVal oErrorLogItem As Object)
        m_Items.Add(oErrorLogItem)
    End Function

#End Region 'Collection Specific - boilerplate
#Region "Friend Methods - do not require access outside of the namespace"

    ''' <summary>
    ''' Appends to existing items; a count of 0 or less reads nothing. Each iteration consumes one
    ''' ErrorLogItem record, whose length depends on ar.Version.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Try
            Dim I, TotalCount As Long
            TotalCount = 0

            TotalCount = ar.GetInt32
            For I = 1 To TotalCount
                Dim oErrorLogItem As New ErrorLogItem
                oErrorLogItem.Load(ar)
                Me.Add(oErrorLogItem)
            Next
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

#End Region 'Friend Methods - do not require access outside of the namespace
End Class

<Serializable()> _
Public Class ErrorProfile

#Region "Constructors"

    ''' <summary>
    ''' Only ID and ProcessSetName are set here. Name stays Nothing, every flag is False and both
    ''' dates hold DateTime.MinValue until they are set or loaded.
    ''' </summary>
    Public Sub New()
        m_ID = 0
        m_ProcessSetName = ""
    End Sub

#End Region 'Constructors

#Region " Class Member Declarations "
    Private m_ID, m_ProcessSetID As Long
    Private m_Name, m_ProcessSetName As String
    ''' <summary>
    ''' Each date has its own Use flag, and the date values are stored whatever the flag says.
    ''' </summary>
    Private m_UseFromDate As Boolean
    Private m_FromDate As DateTime
    Private m_UseToDate As Boolean
    Private m_ToDate As DateTime
    Private m_UseLineRuleErrors As Boolean
    Private m_UsePrecedingRuleErrors As Boolean
    Private m_UseStartRuleErrors As Boolean
    Private m_UseDestinationRuleErrors As Boolean
    Private m_UseSucceedingRuleErrors As Boolean
    Private m_UseEscalationRuleErrors As Boolean
    Private m_UseEscalationActionErrors As Boolean
    Private m_UseServerEventCodeErrors As Boolean
    Private m_UseClientEventCodeErrors As Boolean
    Private m_UseIPCErrors As Boolean
#End Region 'Class Member Declarations

#Region "Properties"

    Public Property ID() As Long
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Long)
            m_ID = Value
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

    Public Property ProcessSetID() As Long
        Get
            Return m_ProcessSetID
        End Get
        Set(ByVal Value As Long)
            m_ProcessSetID = Value
        End Set
    End Property

    Public Property ProcessSetName() As String
        Get
            Return m_ProcessSetName
        End Get
        Set(ByVal Value As String)
            m_ProcessSetName = Value
        End Set
    End Property

    Public Property UseFromDate() As Boolean
        Get
            Return m_UseFromDate
        End Get
        Set(ByVal Value As Boolean)
            m_UseFromDate = Value
        End Set
    End Property

    Public Property FromDate() As DateTime
        Get
            Return m_FromDate
        End Get
        Set(ByVal Value As DateTime)
            m_FromDate = Value
        End Set
    End Property

    Public Property UseToDate() As Boolean
        Get
            Return m_UseToDate
        End Get
        Set(ByVal Value As Boolean)
            m_UseToDate = Value
        End Set
    End Property

    Public Property ToDate() As DateTime
        Get
            Return m_ToDate
        End Get
        Set(ByVal Value As DateTime)
            m_ToDate = Value
        End Set
    End Property

    Public Property UseLineRuleErrors() As Boolean
        Get
            Return m_UseLineRuleErrors
        End Get
        Set(ByVal Value As Boolean)
            m_UseLineRuleErrors = Value
        End Set
    End Property

    Public Property UsePrecedingRuleErrors() As Boolean
        Get
            Return m_UsePrecedingRuleErrors
        End Get
        Set(ByVal Value As Boolean)
            m_UsePrecedingRuleErrors = Value
        End Set
    End Property

    Public Property UseStartRuleErrors() As Boolean
        Get
            Return m_UseStartRuleErrors
        End Get
        Set(ByVal Value As Boolean)
            m_UseStartRuleErrors = Value
        End Set
    End Property

    Public Property UseDestinationRuleErrors() As Boolean
        Get
            Return m_UseDestinationRuleErrors
        End Get
        Set(ByVal Value As Boolean)
            m_UseDestinationRuleErrors = Value
        End Set
    End Property

    Public Property UseSucceedingRuleErrors() As Boolean
        Get
            Return m_UseSucceedingRuleErrors
        End Get
        Set(ByVal Value As Boolean)
            m_UseSucceedingRuleErrors = Value
        End Set
    End Property

    Public Property UseEscalationRuleErrors() As Boolean
        Get
            Return m_UseEscalationRuleErrors
        End Get
        Set(ByVal Value As Boolean)
            m_UseEscalationRuleErrors = Value
        End Set
    End Property

    Public Property UseEscalationActionErrors() As Boolean
        Get
            Return m_UseEscalationActionErrors
        End Get
        Set(ByVal Value As Boolean)
            m_UseEscalationActionErrors = Value
        End Set
    End Property

    Public Property UseServerEventCodeErrors() As Boolean
        Get
            Return m_UseServerEventCodeErrors
        End Get
        Set(ByVal Value As Boolean)
            m_UseServerEventCodeErrors = Value
        End Set
    End Property

    Public Property UseClientEventCodeErrors() As Boolean
        Get
            Return m_UseClientEventCodeErrors
        End Get
        Set(ByVal Value As Boolean)
            m_UseClientEventCodeErrors = Value
        End Set
    End Property

    Public Property UseIPCErrors() As Boolean
        Get
            Return m_UseIPCErrors
        End Get
        Set(ByVal Value As Boolean)
            m_UseIPCErrors = Value
        End Set
    End Property
#End Region 'Properties
#Region "Friend Methods - do not require access outside of the namespace"

    ''' <summary>
    ''' Fixed 18-value layout: ID, Name, ProcessSetID, ProcessSetName, each date preceded by its Use
    ''' flag, then ten Boolean switches. There is no Try block, so archive errors keep their
    ''' original type.
    ''' </summary>
    Friend Sub Save(ByVal ar As ArchiveX)
        ar.AddInt64(m_ID)
        ar.AddString(m_Name)
        ar.AddInt64(m_ProcessSetID)
        ar.AddString(m_ProcessSetName)
        ar.AddBool(m_UseFromDate)
        ' Written even when UseFromDate is False, so the record length never changes.
        ar.AddDateTime(m_FromDate)
        ar.AddBool(m_UseToDate)
        ar.AddDateTime(m_ToDate)
        ar.AddBool(m_UseLineRuleErrors)
        ar.AddBool(m_UsePrecedingRuleErrors)
        ar.AddBool(m_UseStartRuleErrors)
        ar.AddBool(m_UseDestinationRuleErrors)
        ar.AddBool(m_UseSucceedingRuleErrors)
        ar.AddBool(m_UseEscalationRuleErrors)
        ar.AddBool(m_UseEscalationActionErrors)
        ar.AddBool(m_UseServerEventCodeErrors)
        ar.AddBool(m_UseClientEventCodeErrors)
        ar.AddBool(m_UseIPCErrors)
    End Sub

    ''' <summary>
    ''' Reads the same 18 values in Save's order. A new field must go in the same position in both
    ''' methods, or every later value shifts.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        m_ID = ar.GetInt64
        m_Name = ar.GetString
        m_ProcessSetID = ar.GetInt64
        m_ProcessSetName = ar.GetString
        m_UseFromDate = ar.GetBool
        m_FromDate = ar.GetDateTime
        m_UseToDate = ar.GetBool
        m_ToDate = ar.GetDateTime
        m_UseLineRuleErrors = ar.GetBool
        m_UsePrecedingRuleErrors = ar.GetBool
        m_UseStartRuleErrors = ar.GetBool
        m_UseDestinationRuleErrors = ar.GetBool
        m_UseSucceedingRuleErrors = ar.GetBool
        m_UseEscalationRuleErrors = ar.GetBool
        m_UseEscalationActionErrors = ar.GetBool
        m_UseServerEventCodeErrors = ar.GetBool
        m_UseClientEventCodeErrors = ar.GetBool
        m_UseIPCErrors = ar.GetBool
    End Sub

#End Region 'Friend Methods - do not require access outside of the namespace
End Class


''' <summary>
''' Collection of ErrorProfile records filled from an archive. Unlike ErrorLog it declares a Friend
''' constructor, so code outside the assembly cannot create one directly.
''' </summary>
<Serializable()> _
Public Class ErrorProfiles
    Implements System.Collections.IEnumerable

#Region " Class Member Declarations "

    ''' <summary>
    ''' Untyped list; Item casts each element to ErrorProfile.
    ''' </summary>
    Friend m_Items As New ArrayList
#End Region 'Class Member Declarations

#Region "Collection Specific - boilerplate"

    Friend Sub New()

    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator
    End Function

    Public ReadOnly Property Item(ByVal index As Integer) As ErrorProfile
        Get
            Return CType(m_Items(index), ErrorProfile)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    Public Function Add(ByVal oErrorProfile As ErrorProfile)
        m_Items.Add(oErrorProfile)
    End Function

#End Region 'Collection Specific - boilerplate

#Region "Friend Methods - do not require access outside of the namespace"

    ''' <summary>
    ''' Appends; a count of 0 or less reads nothing, and each iteration consumes one 18-value
    ''' ErrorProfile record.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Try
            Dim I, TotalCount As Long
            TotalCount = 0

            TotalCount = ar.GetInt32
            For I = 1 To TotalCount
                Dim oErrorProfile As New ErrorProfile
                oErrorProfile.Load(ar)
                Me.Add(oErrorProfile)
            Next
        Catch ex As Exception
            ' A failing record leaves the earlier profiles already appended.
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

#End Region 'Friend Methods - do not require access outside of the namespace
End Class
