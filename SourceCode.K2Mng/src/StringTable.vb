' Collects StringTableEntry objects together with a single PrimaryFolder value, and exposes them
' by index, count and For Each. Load reads an Int32 entry count, then the PrimaryFolder string,
' then that many entries, each reading its own fields. The entries are appended to any already
' held.
Imports System
Imports System.Collections
Imports System.ComponentModel

<Serializable()> public class StringTable
    Implements IEnumerable
#Region "Declarations"
    Friend m_Items As ArrayList = New ArrayList
    ' -------------------------
    Private m_PrimaryFolder As String

#End Region

#Region " Methods "
    ''' <summary>
    ''' Declared Friend, so only code in this assembly can create a table.
    ''' </summary>
    Friend Sub New()
        ' do nothing
    End Sub

#End Region

#Region " Properties "

    Public Property PrimaryFolder() As String
        Get
            Return (m_PrimaryFolder)

        End Get
        Set(ByVal Value As String)
            m_PrimaryFolder = Value

        End Set
    End Property

#End Region

    ' ----------------------------------------------------------------------------
#Region "Public Methods"
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return (m_Items.GetEnumerator)

    End Function

#End Region

    ' ----------------------------------------------------------------------------
#Region "Public Properties"
    Public ReadOnly Property Item(ByVal index As Integer) As StringTableEntry
        Get
            Return (CType(m_Items.Item(index), StringTableEntry))

        End Get
    End Property

    Public ReadOnly Property Count() As Integer

        Get
            Return m_Items.Count

        End Get

    End Property
#End Region

    Public Function Add(ByVal oStringTableEntry As StringTableEntry)
        m_Items.Add(oStringTableEntry)

    End Function
    ' ----------------------------------------------------------------------------
#Region "Friend Methods"

    Friend Sub Load(ByVal ar As ArchiveX)

        Try
            Dim nCount As Long = 0
            Dim c As Long = 0
            Dim oStringTableEntry As StringTableEntry

            nCount = ar.GetInt32()
            ' PrimaryFolder lies between the count and the entries, so it must be read before the
            ' loop.
            PrimaryFolder = ar.GetString()
            ' A count of zero or less skips the loop and sets only PrimaryFolder.
            For c = 1 To nCount
                oStringTableEntry = New StringTableEntry
                oStringTableEntry.Load(ar)
                Me.Add(oStringTableEntry)
            Next

        Catch Ex As Exception

            Throw New Exception(Ex.Message)

        End Try

    End Sub

#End Region

End Class
