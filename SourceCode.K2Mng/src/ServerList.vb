' Keeps an ordered list of ServerListItem entries in an ArrayList that callers can index, count
' and enumerate with For Each. Load reads an Int32 count from an archive and then builds that many
' items, each reading its own name and port. The items are appended after any already held, so
' RemoveAll must be called first to get a fresh list.
Imports System
Imports System.Collections
Imports System.ComponentModel

<Serializable()> public class ServerList
    Implements IEnumerable
#Region "Declarations"
    Friend m_Items As ArrayList = New ArrayList
#End Region

#Region "Methods"
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return (m_Items.GetEnumerator)

    End Function

#End Region

#Region "Properties"
    Public ReadOnly Property Item(ByVal index As Integer) As ServerListItem
        Get
            ' The index runs from 0 to Count - 1, and ArrayList throws outside that range.
            Return (CType(m_Items.Item(index), ServerListItem))

        End Get
    End Property

    Public ReadOnly Property Count() As Integer

        Get
            Return m_Items.Count

        End Get

    End Property
#End Region

#Region "Public Methods"

    ' ---------------------------------------------------------------------------------
    Public Function RemoveAll()
        m_Items.Clear()
    End Function
    ' ------------------------------------------------------------------------------
    Public Function Add(ByVal oServerListItem As ServerListItem)
        m_Items.Add(oServerListItem)

    End Function
#End Region

#Region "Friend Methods"

    Friend Sub Load(ByVal ar As ArchiveX)

        Try
            Dim nCount As Long = 0
            Dim c As Long = 0
            Dim oListItem As ServerListItem

            nCount = ar.GetInt32()
            ' A count of zero or less skips the loop and adds nothing.
            For c = 1 To nCount
                oListItem = New ServerListItem
                oListItem.Load(ar)
                Me.Add(oListItem)
            Next

        Catch Ex As Exception

            Throw New Exception(Ex.Message)

        End Try

    End Sub
#End Region

End Class
