' Holds one server name and port for ServerList. Save and Load write and read them as a string
' followed by an Int32, in that order.
Imports System
Imports System.Web.Services

<Serializable()> public class ServerListItem
#Region "Declarations"
    Private m_Name As String
    Private m_Port As String

#End Region

#Region "Properties"

    ' ---------------------------------------------------------
    Public Property Name() As String
        Get
            Return (m_Name)
        End Get
        Set(ByVal Value As String)

            m_Name = Value
        End Set
    End Property

    Public Property Port() As Integer
        Get
            ' The port is stored as text and converted back on each read; both the setter and Load
            ' store only numeric text.
            Return CType(m_Port, Integer)
        End Get
        Set(ByVal Value As Integer)
            m_Port = CType(Value, String)
        End Set
    End Property

#End Region

    ' ----------------------------------------------------------------------------
#Region "FRIEND Methods"

    Friend Sub Save(ByVal ar As ArchiveX)

        Try

            ar.AddString(m_Name)
            ' The text port is converted back to Integer so the archive always carries an Int32.
            ar.AddInt32(CType(m_Port, Integer))

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Sub

    Friend Sub Load(ByVal ar As ArchiveX)

        Try

            m_Name = ar.GetString()
            m_Port = CType(ar.GetInt32(), String)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Sub
#End Region

End Class
