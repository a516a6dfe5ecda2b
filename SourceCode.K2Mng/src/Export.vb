' Gathers files to be exported. AddReference reads a whole file into memory and records its bytes,
' name, full path and last write time as a Reference in the list, and the Xml property carries a
' separate string. Item and Count are Friend, so only this assembly can read the gathered
' references back. Neither class is marked Serializable.
Imports System.IO

Public Class Export
    Friend m_Items As New ArrayList

    Friend Overloads ReadOnly Property Item(ByVal index As Integer) As Reference
        Get
            Return CType(m_Items(index), Reference)
        End Get
    End Property

    Friend ReadOnly Property Count() As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    Public Sub AddReference(ByVal ReferencePath As String)
        Dim oRef As New Reference
        Dim oByte() As Byte
        Dim oFileInfo As System.IO.FileInfo
        Dim oStreamIn As FileStream

        oFileInfo = New FileInfo(ReferencePath)
        ' Opened before the Try, so a missing or unreadable file throws here, and there is then no
        ' stream to close.
        oStreamIn = oFileInfo.OpenRead()
        Try
            ' The whole file is buffered. A length above Int32.MaxValue overflows CInt. A
            ' zero-length file gives an empty array, which is not Nothing, so the check below
            ' still passes and a Reference with no bytes is added.
            ReDim oByte(CInt(oStreamIn.Length) - 1)
            oStreamIn.Read(oByte, 0, oStreamIn.Length)

            If Not IsNothing(oByte) Then
                oRef.FileBytes = oByte
                oRef.FileName = oFileInfo.Name
                oRef.Path = ReferencePath
                oRef.ModifiedDate = oFileInfo.LastWriteTime
                m_Items.Add(oRef)
            End If
        Finally
            ' Runs even when reading fails, so the file handle is released.
            oStreamIn.Close()
        End Try
        oRef = Nothing
        oStreamIn = Nothing
        oFileInfo = Nothing

    End Sub

    Private m_Xml As String
    Public Property Xml() As String
        Get
            Return m_Xml
        End Get
        Set(ByVal Value As String)
            m_Xml = Value
        End Set
    End Property


End Class

Public Class Reference

#Region "Public Class Properties"

    Private m_Path, m_FileName As String
    Private m_FileBytes() As Byte
    Private m_ModifiedDate As DateTime

    Public Property Path() As String
        Get
            Return m_Path
        End Get
        Set(ByVal Value As String)
            m_Path = Value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal Value As String)
            m_FileName = Value
        End Set
    End Property

    Public Property FileBytes() As Byte()
        Get
            Return m_FileBytes
        End Get
        Set(ByVal Value As Byte())
            m_FileBytes = Value
        End Set
    End Property

    Public Property ModifiedDate() As DateTime
        Get
            Return m_ModifiedDate
        End Get
        Set(ByVal Value As DateTime)
            m_ModifiedDate = Value
        End Set
    End Property

#End Region 'Public Class Properties

End Class
