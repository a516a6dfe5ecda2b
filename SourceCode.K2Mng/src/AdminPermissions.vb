' Holds per-user administration flags and reads them from an ArchiveX stream. AdminPermission
' writes and reads one record as a user name followed by the admin and export flags, in matching
' order. AdminPermissions.Load reads a 32-bit count and then that many records, appending each to
' its list. Archive failures surface as a plain Exception carrying only the original message.
Imports System.Resources

<Serializable()> _
Public Class AdminPermission
#Region " Class Member Declarations "
    Private m_UserName As String
    Private m_Admin, m_Export As Boolean
#End Region
#Region "Properties"
    Public Property UserName() As String
        Get
            Return m_UserName
        End Get
        Set(ByVal Value As String)
            m_UserName = Value
        End Set
    End Property

    Public Property Admin() As Boolean
        Get
            Return m_Admin
        End Get
        Set(ByVal Value As Boolean)
            m_Admin = Value
        End Set
    End Property

    Public Property Export() As Boolean
        Get
            Return m_Export
        End Get
        Set(ByVal Value As Boolean)
            m_Export = Value
        End Set
    End Property
#End Region 'Properties
#Region "Friend Methods - do not require access outside of the namespace"
    ''' <summary>
    ''' Record layout is string, Boolean, Boolean. Load must read the same three values in the same
    ''' order.
    ''' </summary>
    Friend Sub Save(ByVal ar As ArchiveX)
        Try
            ar.AddString(m_UserName)
            ar.AddBool(m_Admin)
            ar.AddBool(m_Export)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

    Friend Sub Load(ByVal ar As ArchiveX)
        Try
            m_UserName = ar.GetString
            m_Admin = ar.GetBool
            m_Export = ar.GetBool
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
#End Region 'Friend Methods - do not require access outside of the namespace
End Class


<Serializable()> _
Public Class AdminPermissions
    Implements System.Collections.IEnumerable
#Region " Class Member Declarations "
    ''' <summary>
    ''' No constructor is declared, so unlike Activities this collection has an implicit public
    ''' parameterless constructor. Item casts stored elements back to AdminPermission.
    ''' </summary>
    Friend m_Items As New ArrayList
#End Region 'Class Member Declarations
#Region "Collection Specific - boilerplate"
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator
    End Function

    Public ReadOnly Property Item(ByVal index As Integer) As AdminPermission
        Get
            Return CType(m_Items(index), AdminPermission)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    Public Function Add(ByVal oAdminPermission As AdminPermission)
        m_Items.Add(oAdminPermission)
    End Function
#End Region 'Collection Specific - boilerplate 
#Region "Friend Methods - do not require access outside of the namespace"
    ''' <summary>
    ''' Existing items are kept and new ones are appended. A count of zero or less adds nothing,
    ''' while a failure partway through leaves the records read so far in the list.
    ''' </summary>
    Friend Sub Load(ByVal ar As ArchiveX)
        Try
            Dim I, TotalCount As Long
            TotalCount = 0

            TotalCount = ar.GetInt32
            For I = 1 To TotalCount
                Dim oAdminPermission As New AdminPermission
                oAdminPermission.Load(ar)
                Me.Add(oAdminPermission)
            Next
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub
#End Region 'Friend Methods - do not require access outside of the namespace
End Class
