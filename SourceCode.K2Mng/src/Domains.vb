' Holds domain name and path pairs that are read from or written to an ArchiveX stream.
' Domains.Load reads a 32-bit count and appends that many Domain records, each reading its name
' and then its path.
Imports System

<Serializable()> _
Public Class Domain
    Private m_Name, m_Path As String

    ''' <summary>
    ''' Arguments come path first and name second, while the archive order is name then path.
    ''' </summary>
    Public Sub New(ByVal lPath As String, ByVal lName As String)
        m_Name = lName
        m_Path = lPath
    End Sub

    ''' <summary>
    ''' Parameterless form used by Domains.Load. Name and Path stay Nothing until Load fills them,
    ''' since both properties are read-only.
    ''' </summary>
    Public Sub New()
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property Path() As String
        Get
            Return m_Path
        End Get
    End Property

    Friend Sub Save(ByVal ar As ArchiveX)
        Try
            ar.AddString(m_Name)
            ar.AddString(m_Path)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

    Friend Sub Load(ByVal ar As ArchiveX)
        Try
            m_Name = ar.GetString
            m_Path = ar.GetString
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
End Class

<Serializable()> _
Public Class Domains
    Implements System.Collections.IEnumerable

    Friend m_Items As New ArrayList

    Friend Sub New()
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator
    End Function

    Public ReadOnly Property Item(ByVal index As Integer) As Domain
        Get
            Return CType(m_Items(index), Domain)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    Public Function Add(ByVal oDomain As Domain)
        m_Items.Add(oDomain)
    End Function

    ''' <summary>
    ''' Appends to existing items; a count of 0 or less reads nothing. Errors are rethrown with only
    ''' the message kept.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Try
            Dim I, TotalCount As Long
            TotalCount = 0

            TotalCount = ar.GetInt32
            For I = 1 To TotalCount
                Dim oDomain As New Domain

                oDomain.Load(ar)
                Me.Add(oDomain)
            Next
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
End Class
