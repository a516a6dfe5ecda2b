' Represents one worklist entry: id, process, activity and event names, folio, start date,
' destination and status. Save and Load exchange these with an archive in a fixed order. The
' status byte exists only in archives whose version is above 3, so both methods test the same
' condition at the same point.
Imports System
Imports System.Data

<Serializable()> _
Public Class WorkListItem

    Public Sub New()

    End Sub

#Region "Enums"

    ''' <summary>
    ''' Based on Byte so Save can write the status as a single byte and Load can cast it back.
    ''' </summary>
    Public Enum WorklistStatus As Byte
        Available = 0
        Open = 1
        Allocated = 2
        Sleep = 3
    End Enum

#End Region
#Region "Declarations"
    Private m_ID As Long
    Private m_ProcName As String
    Private m_ActivityName As String
    Private m_EventName As String
    Private m_Folio As String
    Private m_StartDate As Date
    Private m_Destination As String
    Private m_Status As WorklistStatus

#End Region

#Region " Methods "

#End Region

#Region "Properties"

    Public Property ID() As Long
        Get
            Return (m_ID)

        End Get
        Set(ByVal Value As Long)
            m_ID = Value

        End Set
    End Property
    Public Property ProcName() As String
        Get
            Return (m_ProcName)

        End Get
        Set(ByVal Value As String)
            m_ProcName = Value

        End Set
    End Property
    Public Property ActivityName() As String
        Get
            Return (m_ActivityName)

        End Get
        Set(ByVal Value As String)
            m_ActivityName = Value

        End Set
    End Property
    Public Property EventName() As String
        Get
            Return (m_EventName)

        End Get
        Set(ByVal Value As String)
            m_EventName = Value

        End Set
    End Property
    Public Property Folio() As String
        Get
            Return (m_Folio)

        End Get
        Set(ByVal Value As String)
            m_Folio = Value

        End Set
    End Property
    Public Property StartDate() As Date
        Get
            Return (m_StartDate)

        End Get
        Set(ByVal Value As Date)
            m_StartDate = Value

        End Set
    End Property
    Public Property Destination() As Object
        Get
            Return (m_Destination)

        End Get
        Set(ByVal Value As Object)
            ' Typed Object but stored in a String field, so an assigned value is converted to
            ' text.
            m_Destination = Value

        End Set
    End Property
    Public Property Status() As WorklistStatus
        Get
            Return(m_Status)
        End Get
        Set(ByVal Value As WorklistStatus)
            m_Status = Value
        End Set
    End Property

#End Region

    ' ----------------------------------------------------------------------------
#Region "Friend methods"

    Friend Sub Save(ByVal ar As ArchiveX)

        Try
            ' The Long id is narrowed to Int32 for the archive, so an id outside the Int32 range
            ' cannot be saved.
            ar.AddInt32(CType(m_ID, Int32))
            ar.AddString(m_ProcName)
            ar.AddString(m_ActivityName)
            ar.AddString(m_EventName)
            ar.AddString(m_Folio)
            ar.AddDateTime(m_StartDate)
            ar.AddString(m_Destination)
            ' Example: a version 3 archive ends at Destination, while a version 4 archive adds the
            ' status byte.
            If Convert.ToInt16(ar.Version)>3 Then ar.AddByte(m_Status)


        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Sub

    Friend Sub Load(ByVal ar As ArchiveX)

        Try
            m_ID = ar.GetInt32()
            m_ProcName = ar.GetString()
            m_ActivityName = ar.GetString()
            m_EventName = ar.GetString()
            m_Folio = ar.GetString()
            m_StartDate = ar.GetDateTime()
            m_Destination = ar.GetString()
            ' For version 3 or lower, Status keeps its current value, which for a new item is
            ' Available.
            If Convert.ToInt16(ar.Version)>3 Then m_Status = CType(ar.GetByte(), WorklistStatus)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Sub
#End Region

End Class
