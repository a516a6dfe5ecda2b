' Reads activity records from an ArchiveX stream into a list. Activities.Load takes a 32-bit count
' and then, for each entry, creates an Activity that reads its own fields and appends it.
' Activity.Save writes the same seven fields in the same order that Activity.Load reads them, so
' the two methods define one record layout and must change together. Every archive failure is
' rethrown as a plain Exception that keeps only the original message.
#Region "Activity"
Imports System.Resources

<Serializable()> _
Public Class Activities
    Implements System.Collections.IEnumerable

#Region " Class Member Declarations "

    ''' <summary>
    ''' Untyped list. Item casts each element back to Activity, so anything else placed here through
    ''' Friend access fails when it is read.
    ''' </summary>
    Friend m_Items As New ArrayList
#End Region 'Class Member Declarations

#Region "Collection Specific - boilerplate"

    ''' <summary>
    ''' Friend constructor: code outside this assembly cannot create an empty collection itself; the
    ''' list comes from the field initializer.
    ''' </summary>
    Friend Sub New()

    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator
    End Function

    Public ReadOnly Property Item(ByVal index As Integer) As Activity
        Get
            Return CType(m_Items(index), Activity)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    Public Function Add(ByVal oActivity As Activity)
        m_Items.Add(oActivity)
    End Function

#End Region 'Collection Specific - boilerplate

#Region "Friend Methods - do not require access outside of the namespace"

    ''' <summary>
    ''' Appends to whatever is already held rather than replacing it. The count is read as Int32
    ''' into a Long loop variable. A count of 0 or below runs no iterations, and a count of 3
    ''' consumes three consecutive Activity records from the stream.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Try
            Dim I, TotalCount As Long
            TotalCount = 0

            TotalCount = ar.GetInt32
            For I = 1 To TotalCount
                Dim oActivity As New Activity
                oActivity.Load(ar)
                Me.Add(oActivity)
            Next
        Catch ex As Exception
            ' Wrapping drops the original exception type, inner exception and stack trace.
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

#End Region 'Friend Methods - do not require access outside of the namespace
End Class

<Serializable()> _
Public Class Activity

#Region " Class Member Declarations "
    Private m_ID, m_ProcID As Long
    Private m_Name, m_Description, m_MetaData As String
    Private m_Priority, m_ExpectedDuration As Integer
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

    Public Property ProcID() As Long
        Get
            Return m_ProcID
        End Get
        Set(ByVal Value As Long)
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

    Public Property Metadata() As String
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
#End Region 'Properties
#Region "Friend Methods - do not require access outside of the namespace"
    ''' <summary>
    ''' Layout: ID and ProcID as Int64, then Name, Description and MetaData as strings, then
    ''' Priority and ExpectedDuration as Int32.
    ''' </summary>
    Friend Sub Save(ByVal ar As ArchiveX)
        Try

            ar.AddInt64(m_ID)
            ar.AddInt64(m_ProcID)
            ar.AddString(m_Name)
            ar.AddString(m_Description)
            ar.AddString(m_MetaData)
            ar.AddInt32(m_Priority)
            ar.AddInt32(m_ExpectedDuration)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads in exactly Save's order. Reordering any read would shift every later field and assign
    ''' values to the wrong members.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Try
            m_ID = ar.GetInt64
            m_ProcID = ar.GetInt64
            m_Name = ar.GetString
            m_Description = ar.GetString
            m_MetaData = ar.GetString
            m_Priority = ar.GetInt32
            m_ExpectedDuration = ar.GetInt32
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
#End Region 'Friend Methods - do not require access outside of the namespace
End Class
    
#End Region 'Activity
