' Describes one user by name, description and email address, plus a Permissions object that is
' fetched separately. Save and Load move only the three strings through an archive, in the same
' order. Permissions therefore stays unset after Load until LoadPermissions runs.
Imports System
Imports System.Web.Services
Imports System.ComponentModel
Imports SourceCode.Security.AccessControl

<Serializable()> public class User
#Region "Declarations"
    Private m_Name As String
    Private m_Description As String
    Private m_EmailAddress As String
    ' --------
    Private m_Permissions As Permissions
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

    ' ---------------------------------------------------------
    Public Property Description() As String
        Get
            Return (m_Description)
        End Get
        Set(ByVal Value As String)
            m_Description = Value
        End Set
    End Property

    ' ---------------------------------------------------------

    Public Property EmailAddress() As String
        Get
            Return (m_EmailAddress)

        End Get
        Set(ByVal Value As String)
            m_EmailAddress = Value

        End Set
    End Property

    ' ---------------------------------------------------------
    Public Property Permissions() As Permissions
        Get
            Return (m_Permissions)

        End Get
        Set(ByVal Value As Permissions)
            m_Permissions = Value

        End Set
    End Property

#End Region

    ' ----------------------------------------------------------------------------
#Region "Public Methods"

    ''' <summary>
    ''' Asks the passed object for this user's permissions through a late-bound GetUserPermissions
    ''' call, so any object with that method works and a missing method only shows up at run time.
    ''' Nothing is requested when the name is empty, and a Nothing result keeps the permissions
    ''' already held.
    ''' </summary>
    Public Sub LoadPermissions(ByVal oK2Manager As Object)

        Try
            Dim oPermissions As Permissions

            If (m_Name <> "") Then
                oPermissions = New Permissions
                oPermissions = CType(oK2Manager.GetUserPermissions(m_Name), Permissions)
                If Not (IsNothing(oPermissions)) Then

                    m_Permissions = oPermissions

                End If


            End If


        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Sub
#End Region

    ' ----------------------------------------------------------------------------
#Region "Friend Methods"

    Friend Sub Save(ByVal ar As ArchiveX)

        Try
            ' The order name, description, email must match Load exactly.
            ar.AddString(m_Name)
            ar.AddString(m_Description)
            ar.AddString(m_EmailAddress)
            

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Sub

    Friend Sub Load(ByVal ar As ArchiveX)

        Try
            m_Name = ar.GetString()
            m_Description = ar.GetString()
            m_EmailAddress = ar.GetString()

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Sub

#End Region

End Class
