Imports System
Imports SourceCode.Security.AccessControl

''' <summary>
''' One name and value pair of a string table.
''' </summary>
<Serializable()> public class StringTableEntry
#Region "Declarations"
    Private m_Name As String
    Private m_Value As String
#End Region

#Region " Methods "

#End Region

#Region "Properties"

    Public Property Name() As String
        Get
            Return (m_Name)

        End Get
        Set(ByVal Value As String)
            m_Name = Value

        End Set
    End Property

    Public Property Value() As String
        Get
            Return (m_Value)

        End Get
        Set(ByVal Value As String)
            ' Inside the setter, Value is the parameter, not the property, so this stores the
            ' incoming text rather than calling the property again.
            m_Value = Value

        End Set
    End Property

#End Region

    ' ----------------------------------------------------------------------------
#Region "Friend methods"

    Friend Sub Save(ByVal ar As ArchiveX)
        Try
            ' Name is written before value. Load reads in the same order.
            ar.AddString(m_Name)
            ar.AddString(m_Value)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' StringTable.Load calls this once per entry, after its count and PrimaryFolder, so it must
    ''' read exactly two strings; reading more or fewer would shift every later entry.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Try
            m_Name = ar.GetString()
            m_Value = ar.GetString()
        Catch ex As Exception
            ' The rethrow keeps only the message; the caller sees a plain Exception whatever type
            ' GetString raised.
            Throw New Exception(ex.Message)
        End Try

    End Sub

#End Region


End Class
