' Holds queue definitions read from an ArchiveX stream. DestQueue carries an ID, three strings and
' an interval, and its Save and Load move them in one shared order. DestQueues.Load reads a 32-bit
' count and appends that many DestQueue records to its list. Failures are rethrown as a plain
' Exception with only the message kept.
Imports System

<Serializable()> _
Public Class DestQueue
#Region " Class Member Declarations "
    ''' <summary>
    ''' ID is Int32 here, so it is archived with AddInt32 and GetInt32 rather than the Int64 calls
    ''' used for Activity IDs.
    ''' </summary>
    Private m_ID As Int32
    Private m_Name, m_Root, m_Data As String
    Private m_Interval As Int32
#End Region
    Public Property ID() As Int32
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Int32)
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
    Public Property Root() As String
        Get
            Return m_Root
        End Get
        Set(ByVal Value As String)
            m_Root = Value
        End Set
    End Property
    Public Property Data() As String
        Get
            Return m_Data
        End Get
        Set(ByVal Value As String)
            m_Data = Value
        End Set
    End Property
    Public Property Interval() As Integer
        Get
            Return m_Interval
        End Get
        Set(ByVal Value As Integer)
            m_Interval = Value
        End Set
    End Property

    ''' <summary>
    ''' Layout: Int32 ID, Name, Root, Data, Int32 Interval. Load reads the same sequence.
    ''' </summary>
    Friend Sub Save(ByVal ar As ArchiveX)
        Try

            ar.AddInt32(m_ID)
            ar.AddString(m_Name)
            ar.AddString(m_Root)
            ar.AddString(m_Data)
            ar.AddInt32(m_Interval)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Sub

    Friend Sub Load(ByVal ar As ArchiveX)
        Try
            m_ID = ar.GetInt32
            m_Name = ar.GetString
            m_Root = ar.GetString
            m_Data = ar.GetString
            m_Interval = ar.GetInt32
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

End Class 'DestQueue

<Serializable()> _
Public Class DestQueues
    Implements System.Collections.IEnumerable

#Region "Class Member Declarations"
    ''' <summary>
    ''' Untyped list of DestQueue objects; Item casts each element on read.
    ''' </summary>
    Friend m_Items As New ArrayList
#End Region 'Class Member Declarations

#Region "Collection Specific - boilerplate"

    ''' <summary>
    ''' Friend constructor keeps creation inside the assembly. The list starts empty and only Load
    ''' or Add fill it.
    ''' </summary>
    Friend Sub New()

    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator
    End Function

    ''' <summary>
    ''' Zero-based index; an index outside 0 to Count-1 throws from the ArrayList.
    ''' </summary>
    Public ReadOnly Property Item(ByVal index As Integer) As DestQueue
        Get
            Return CType(m_Items(index), DestQueue)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    Public Function Add(ByVal oDestQueue As DestQueue)
        m_Items.Add(oDestQueue)
    End Function

#End Region 'Collection Specific - boilerplate

    ''' <summary>
    ''' Appends rather than replaces. A count of 0 or below reads no records, and each iteration
    ''' consumes one full DestQueue record before the next begins.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Try
            Dim I, TotalCount As Long
            TotalCount = 0

            TotalCount = ar.GetInt32
            For I = 1 To TotalCount
                Dim oDestQueue As New DestQueue
                oDestQueue.Load(ar)
                Me.Add(oDestQueue)
            Next
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
End Class
