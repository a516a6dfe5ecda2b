' Holds a group's name, description and permissions. Save and Load archive only the name and
' description, in that order. Permissions must therefore be fetched again afterwards through
' LoadPermissions, which asks a late-bound manager object for the group's permissions by name.
Imports System.Resources

<Serializable()> _
Public Class Group

#Region "Constructors"

    Public Sub New()

    End Sub

#End Region 'Constructors

#Region " Class Member Declarations "
    Private m_Name, m_Description As String
    Private m_Permissions As Permissions
#End Region 'Class Member Declarations

#Region "Properties"

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal Value As String)
            m_Description = Value
        End Set
    End Property

    Public Property Permissions() As Permissions
        Get
            Return m_Permissions
        End Get
        Set(ByVal Value As Permissions)
            m_Permissions = Value
        End Set
    End Property
#End Region 'Properties

#Region "Public Methods"
    Public Sub LoadPermissions(ByVal oK2Manager As Object)
        Dim oPermissions As Permissions
        Dim Ex As Exception

        Try
            ' In VB a name that is Nothing compares equal to "" here, so no lookup is made for a
            ' missing or empty name.
            If m_Name <> "" Then
                oPermissions = New Permissions

                ' Late-bound call: it is resolved at run time on whatever object is passed, and
                ' its result is converted to Permissions. A non-Nothing reply replaces
                ' m_Permissions, while a Nothing reply keeps the old one.
                oPermissions = oK2Manager.GetGroupPermissions(m_Name)

                If Not IsNothing(oPermissions) Then
                    m_Permissions = oPermissions
                End If

            End If

        Catch Ex
            Throw New System.Exception(Ex.Message)
        End Try
    End Sub
#End Region 'Public Methods
#Region "Archive Methods"
    Public Sub Save(ByVal ar As ArchiveX)
        Try
            ar.AddString(m_Name)
            ar.AddString(m_Description)

        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

    Public Sub Load(ByVal ar As ArchiveX)
        Try
            m_Name = ar.GetString
            m_Description = ar.GetString
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Sub

#End Region 'Archive Methods

End Class
