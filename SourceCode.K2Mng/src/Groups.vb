<Serializable()> _
Public Class Groups
	Implements System.Collections.IEnumerable

#Region "Interface"
	''' <summary>
	''' Returns a enumerator.
	''' </summary>
	''' <returns>A enumerator.</returns>
	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		Return m_Items.GetEnumerator()
	End Function


	''' <summary>
	''' Returns a group based on the index.
	''' </summary>
	''' <param name="index">The index.</param>
	''' <returns>a group.</returns>
	Default Public ReadOnly Property Item(ByVal index As Integer) As Group
		Get
			' An index outside 0 to Count - 1 throws from the ArrayList.
			Return CType(m_Items(index), Group)
		End Get
	End Property


	''' <summary>
	''' Returns the number of groups in the collection.
	''' </summary>
	''' <returns>a count.</returns>
	Public ReadOnly Property Count() As Int32
		Get
			Return m_Items.Count
		End Get
	End Property


	''' <summary>
	''' Adds a group to the collection.
	''' </summary>
	''' <returns>an object.</returns>
	Public Function Add(ByVal oGroup As Group)
		m_Items.Add(oGroup)
	End Function

#End Region

#Region "Members"
	Friend m_Items As New System.Collections.ArrayList
#End Region

#Region "Helper Methods"
	''' <summary>
	''' Appends to any existing items without clearing them. Reads an Int32 count, then that many
	''' groups. A count of zero or less reads nothing more.
	''' </summary>
	Friend Sub Load(ByVal ar As ArchiveX)

		Dim i As Int64
		Dim iCount As Int64
		Dim oRef As Group

		Try

			iCount = 0
			iCount = ar.GetInt32

			For i = 1 To iCount
				oRef = New Group
				oRef.Load(ar)
				Add(oRef)
			Next

		Catch ex As System.Exception
			' Any failure reaches callers as a plain System.Exception carrying only the message.
			Throw New System.Exception(ex.Message)
		End Try

	End Sub
#End Region

End Class
