' Stand-in for SourceCode.K2CSC.ArchiveX, the workflow server's message archive: a typed list of
' fields, read back in the order they were written, with the version of the layout they follow.
Namespace SourceCode.K2CSC

    <Serializable()> Public Class ArchiveX
        Private ReadOnly m_Fields As New List(Of Object)
        Private m_Position As Integer
        Private m_Version As SByte

        Public Sub AddVersion(ByVal Version As SByte)
            m_Version = Version
        End Sub

        Public ReadOnly Property Version() As SByte
            Get
                Return m_Version
            End Get
        End Property

        ' Closes the archive for sending: reading starts again at the first field.
        Public Sub Update()
            m_Position = 0
        End Sub

        Public ReadOnly Property Position() As Integer
            Get
                Return m_Position
            End Get
        End Property

        Public ReadOnly Property Size() As Integer
            Get
                Return m_Fields.Count
            End Get
        End Property

        Public Sub AddString(ByVal Value As String)
            m_Fields.Add(If(Value, ""))
        End Sub
        Public Sub AddInt16(ByVal Value As Short)
            m_Fields.Add(Value)
        End Sub
        Public Sub AddInt32(ByVal Value As Integer)
            m_Fields.Add(Value)
        End Sub
        Public Sub AddInt64(ByVal Value As Long)
            m_Fields.Add(Value)
        End Sub
        Public Sub AddBool(ByVal Value As Boolean)
            m_Fields.Add(Value)
        End Sub
        Public Sub AddByte(ByVal Value As Byte)
            m_Fields.Add(Value)
        End Sub
        Public Sub AddDateTime(ByVal Value As DateTime)
            m_Fields.Add(Value)
        End Sub
        Public Sub AddByteArray(ByVal Value As Byte())
            m_Fields.Add(If(Value, New Byte() {}))
        End Sub

        Public Function GetString() As String
            Return ReadField(Of String)()
        End Function
        Public Function GetInt16() As Short
            Return ReadField(Of Short)()
        End Function
        Public Function GetInt32() As Integer
            Return ReadField(Of Integer)()
        End Function
        Public Function GetInt64() As Long
            Return ReadField(Of Long)()
        End Function
        Public Function GetBool() As Boolean
            Return ReadField(Of Boolean)()
        End Function
        Public Function GetByte() As Byte
            Return ReadField(Of Byte)()
        End Function
        Public Function GetDateTime() As DateTime
            Return ReadField(Of DateTime)()
        End Function
        Public Function GetByteArray() As Byte()
            Return ReadField(Of Byte())()
        End Function

        ' A field read as another type than it was written as means the two sides disagree on the layout.
        Private Function ReadField(Of T)() As T
            If m_Position >= m_Fields.Count Then
                Throw New InvalidOperationException("The archive has no field left to read at position " & m_Position & ".")
            End If
            Dim field As Object = m_Fields(m_Position)
            If Not TypeOf field Is T Then
                Throw New InvalidCastException("Field " & m_Position & " is " & field.GetType().Name & ", read as " & GetType(T).Name & ".")
            End If
            m_Position += 1
            Return DirectCast(field, T)
        End Function
    End Class

End Namespace
