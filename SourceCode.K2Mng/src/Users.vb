' Holds an ordered ArrayList of User objects, with indexing, a count and For Each. Load reads an
' Int32 count and then that many users, each reading its name, description and email, and appends
' them to the current list. Call RemoveAll first to get a fresh list.
Imports System
Imports System.Collections
Imports System.Web.Services
Imports System.ComponentModel

<Serializable()> public class Users
    Implements IEnumerable
#Region "Declarations"
    Friend m_Items As ArrayList = New ArrayList
#End Region

#Region " Methods "
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return (m_Items.GetEnumerator)

    End Function

#End Region

#Region " Properties "
    Public ReadOnly Property Item(ByVal index As Integer) As User
        Get
            ' The index runs from 0 to Count - 1, and ArrayList throws outside that range.
            Return (CType(m_Items.Item(index), User))

        End Get
    End Property

    Public ReadOnly Property Count() As Integer

        Get
            Return m_Items.Count

        End Get

    End Property
#End Region

    ' ----------------------------------------------------------------------------
#Region "Public Methods"

    Public Function RemoveAll()
        m_Items.Clear()
    End Function

    Public Function Add(ByVal oUser As User)

        m_Items.Add(oUser)

    End Function

#End Region

    ' ----------------------------------------------------------------------------
#Region "Friend Methods"

    Friend Sub Load(ByVal ar As ArchiveX)
        Try
            Dim nCount As Long = 0
            Dim c As Long = 0
            Dim oUser As User

            nCount = ar.GetInt32()
            ' A count of zero or less reads nothing further.
            For c = 1 To nCount
                oUser = New User
                oUser.Load(ar)
                Me.Add(oUser)
            Next

        Catch Ex As Exception

            Throw New Exception(Ex.Message)

        End Try


    End Sub

#End Region


End Class
