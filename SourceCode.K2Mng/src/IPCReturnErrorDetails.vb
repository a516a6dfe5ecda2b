''' <summary>
''' Carries the ID, server and port of an IPC return error and serialises them through an ArchiveX,
''' with Save and Load sharing one field order.
''' </summary>
<Serializable()> Public Class IPCReturnErrorDetails
#Region "Properties"
	''' <summary>
	''' Sets/gets the id.
	''' </summary>
	Public Property [ID]() As Long
		Get
			Return m_ID
		End Get
		Set(ByVal Value As Long)
			m_ID = Value
		End Set
	End Property


	''' <summary>
	''' Sets/gets the server.
	''' </summary>
	Public Property [Server]() As String
		Get
			Return m_Server
		End Get
		Set(ByVal Value As String)
			m_Server = Value
		End Set
	End Property


	''' <summary>
	''' Sets/gets the port.
	''' </summary>
	Public Property [Port]() As Int32
		Get
			Return m_Port
		End Get
		Set(ByVal Value As Int32)
			m_Port = Value
		End Set
	End Property
#End Region

#Region "Members"
	''' <summary>
	''' These fields have no initialisers, so m_Server stays Nothing until it is set or loaded.
	''' </summary>
	Private m_ID As Long
	Private m_Server As String
	Private m_Port As Int32
#End Region

#Region "Helper"
	''' <summary>
	''' Writes ID as Int64, Server as a string, then Port as Int32; Load reads in this same order.
	''' </summary>
	Friend Sub Save(ByVal ar As ArchiveX)
		ar.AddInt64(m_ID)
		ar.AddString(m_Server)
		ar.AddInt32(m_Port)
	End Sub

	Friend Sub Load(ByVal ar As ArchiveX)
		m_ID = ar.GetInt64
		m_Server = ar.GetString
		m_Port = ar.GetInt32
	End Sub
#End Region
End Class
