''' <summary>
''' Holds the ID, server, port, connection string and process of an IPC error and moves them through
''' an ArchiveX. Save writes the five fields and Load reads them back. Both methods must keep the
''' same field order and types to stay in step.
''' </summary>
<Serializable()> Public Class IPCErrorDetails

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


	''' <summary>
	''' Sets/gets the connectionstring.
	''' </summary>
	Public Property [ConnectionString]() As String
		Get
			Return m_ConnectionString
		End Get
		Set(ByVal Value As String)
			m_ConnectionString = Value
		End Set
	End Property


	''' <summary>
	''' Sets/gets the process.
	''' </summary>
	Public Property [Process]() As String
		Get
			Return m_Process
		End Get
		Set(ByVal Value As String)
			m_Process = Value
		End Set
	End Property

#Region "Members"
	''' <summary>
	''' The fields start at 0 or an empty string, so Save on a new instance writes defined values.
	''' </summary>
	Private m_ID As Long = 0
	Private m_Server As String = ""
	Private m_Port As Int32 = 0
	Private m_ConnectionString As String = ""
	Private m_Process As String = ""
#End Region

#Region "Helper"
	''' <summary>
	''' Writes ID as Int64, then Server, Port as Int32, ConnectionString and Process; any reorder or
	''' new field here needs the same change in Load.
	''' </summary>
	Friend Sub Save(ByVal ar As ArchiveX)
		ar.AddInt64(m_ID)
		ar.AddString(m_Server)
		ar.AddInt32(m_Port)
		ar.AddString(m_ConnectionString)
		ar.AddString(m_Process)
	End Sub

	''' <summary>
	''' Reads in exactly the order Save wrote; a mismatch puts every later value into the wrong
	''' field.
	''' </summary>
	Friend Sub Load(ByVal ar As ArchiveX)
		m_ID = ar.GetInt64
		m_Server = ar.GetString
		m_Port = ar.GetInt32
		m_ConnectionString = ar.GetString
		m_Process = ar.GetString
	End Sub
#End Region

End Class
