' Holds an ID, a code text, a code name and a numeric code type, and moves them through an
' ArchiveX stream with Save and Load sharing one field order.
Imports System.Resources

<Serializable()> _
Public Class CodeItem

#Region " Class Member Declarations "
    Private m_ID As Long
    Private m_CodeText, m_CodeName As String
    Private m_CodeType As Integer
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

    Public Property CodeText() As String
        Get
            Return m_CodeText
        End Get
        Set(ByVal Value As String)
            m_CodeText = Value
        End Set
    End Property


    Public Property CodeName() As String
        Get
            Return m_CodeName
        End Get
        Set(ByVal Value As String)
            m_CodeName = Value
        End Set
    End Property

    Public Property CodeType() As Integer
        Get
            Return m_CodeType
        End Get
        Set(ByVal Value As Integer)
            m_CodeType = Value
        End Set
    End Property
#End Region 'Properties

#Region "Friend Methods - do not require access outside of the namespace"

    ''' <summary>
    ''' Layout is Int64 ID, CodeText, CodeName, Int32 CodeType. There is no Try block here, so
    ''' archive exceptions reach the caller with their original type.
    ''' </summary>
    Friend Sub Save(ByVal ar As ArchiveX)

        ar.AddInt64(m_ID)
        ar.AddString(m_CodeText)
        ar.AddString(m_CodeName)
        ar.AddInt32(m_CodeType)
    End Sub

    ''' <summary>
    ''' Must mirror Save field for field; a mismatch would shift every later read in the stream.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        m_ID = ar.GetInt64
        m_CodeText = ar.GetString
        m_CodeName = ar.GetString
        m_CodeType = ar.GetInt32
    End Sub

#End Region 'Friend Methods - do not require access outside of the namespace

End Class
