''' <summary>
''' Holds WorkListItem objects, filled by Load from an ArchiveX stream and exposed through indexing,
''' Count and For Each enumeration over the inner ArrayList.
''' </summary>
<Serializable()> Public Class WorkListItems
    Implements IEnumerable
    Friend m_Items As New ArrayList

    Friend Sub New()
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator
    End Function

    Default Public ReadOnly Property Item(ByVal index As Integer) As WorkListItem
        Get
            Return CType(m_Items(index), WorkListItem)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    Public Function Add(ByVal oWorkListItem As WorkListItem) As Object
        m_Items.Add(oWorkListItem)
    End Function

    Friend Sub Load(ByVal ar As ArchiveX)

        Try
            Dim itemCount As Long = 0
            Dim counter As Long
            ' The archive is read in sequence: an Int32 count comes first, then each item reads
            ' its own data in turn. A count of zero or less loads nothing.
            itemCount = ar.GetInt32
            For counter = 1 To itemCount
                Dim oWorkListItem As New WorkListItem
                oWorkListItem.Load(ar)
                Add(oWorkListItem)
            Next
        Catch ex As Exception

            ' Any failure is rethrown as a plain Exception that carries only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Sub

End Class
