' Stand-in for the workflow server itself. It keeps its state in memory as the XML document that
' the environment variable WORKFLOW_SERVER_DATA names (one state a file, shared by every client in
' the process) and answers each command with a reply in the layout that the client code reads.
' Each command is a private method of this partial class named after the command, taking the
' request (already past its command name) and the reply to fill.
Imports System.Reflection
Imports SourceCode.K2CSC

Namespace WorkflowServer

    Partial Public Class ServerHost
        Private Shared ReadOnly Hosts As New Dictionary(Of String, ServerHost)
        Private ReadOnly m_Data As New XmlDocument
        ' The runtime connections (SourceCode.K2ROM.Connection) opened on this state and not closed.
        Public OpenConnections As Integer

        Public Shared Function Load() As ServerHost
            Dim path As String = Environment.GetEnvironmentVariable("WORKFLOW_SERVER_DATA")
            If String.IsNullOrEmpty(path) Then Throw New Exception("WORKFLOW_SERVER_DATA names no server data file.")
            path = IO.Path.GetFullPath(path)
            SyncLock Hosts
                If Not Hosts.ContainsKey(path) Then
                    Dim host As New ServerHost
                    host.m_Data.Load(path)
                    Hosts(path) = host
                End If
                Return Hosts(path)
            End SyncLock
        End Function

        Public ReadOnly Property Data() As XmlElement
            Get
                Return m_Data.DocumentElement
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return Data.GetAttribute("Name")
            End Get
        End Property

        Public ReadOnly Property Port() As Integer
            Get
                Return CInt(Data.GetAttribute("Port"))
            End Get
        End Property

        Public ReadOnly Property ClientVersion() As SByte
            Get
                Return CSByte(Data.GetAttribute("ClientVersion"))
            End Get
        End Property

        ' Runs one request: its command name, then the command's own fields. The reply carries the
        ' version in force, which decides its layout.
        Public Function Execute(ByVal Request As ArchiveX) As ArchiveX
            Dim command As String = Request.GetString()
            Dim handler As MethodInfo = GetType(ServerHost).GetMethod(command, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Type() {GetType(ArchiveX), GetType(ArchiveX)}, Nothing)
            If handler Is Nothing Then Throw New NotSupportedException("The server does not know the command '" & command & "'.")
            Dim reply As New ArchiveX
            reply.AddVersion(ClientVersion)
            SyncLock Me
                Try
                    handler.Invoke(Me, New Object() {Request, reply})
                Catch ex As TargetInvocationException
                    Throw ex.InnerException
                End Try
            End SyncLock
            reply.Update()
            Return reply
        End Function

        ' The elements that an XPath below the root finds.
        Friend Function Items(ByVal XPath As String) As List(Of XmlElement)
            Dim list As New List(Of XmlElement)
            For Each node As XmlNode In Data.SelectNodes(XPath)
                list.Add(DirectCast(node, XmlElement))
            Next
            Return list
        End Function

        ' The one element that an XPath below the root finds, made (with its path) when it is missing.
        Friend Function Section(ByVal Name As String) As XmlElement
            Dim element As XmlElement = DirectCast(Data.SelectSingleNode(Name), XmlElement)
            If element Is Nothing Then element = DirectCast(Data.AppendChild(m_Data.CreateElement(Name)), XmlElement)
            Return element
        End Function

        ' A new element under Parent, with the given attributes (name, value, name, value, ...).
        Friend Function AddItem(ByVal Parent As XmlElement, ByVal Name As String, ByVal ParamArray Attributes() As Object) As XmlElement
            Dim element As XmlElement = m_Data.CreateElement(Name)
            For i As Integer = 0 To Attributes.Length - 2 Step 2
                element.SetAttribute(CStr(Attributes(i)), Convert.ToString(Attributes(i + 1), Globalization.CultureInfo.InvariantCulture))
            Next
            Parent.AppendChild(element)
            Return element
        End Function

        ' The element with the ID under an XPath, or Nothing.
        Friend Function ItemWithID(ByVal XPath As String, ByVal ID As Long) As XmlElement
            Return Items(XPath).Find(Function(e) Int(e, "ID") = ID)
        End Function

        ' The element with the ID under an XPath; a missing one fails the command.
        Friend Function ExistingItem(ByVal XPath As String, ByVal ID As Long, ByVal What As String) As XmlElement
            Dim element As XmlElement = ItemWithID(XPath, ID)
            If element Is Nothing Then Throw New Exception("The server has no " & What & " " & ID & ".")
            Return element
        End Function

        ' One more than the largest ID attribute among the elements an XPath finds.
        Friend Function NextID(ByVal XPath As String) As Long
            Dim id As Long = 0
            For Each element As XmlElement In Items(XPath)
                id = Math.Max(id, Int(element, "ID"))
            Next
            Return id + 1
        End Function

        Friend Shared Function Int(ByVal Element As XmlElement, ByVal Name As String) As Long
            Dim text As String = Element.GetAttribute(Name)
            Return If(text.Length = 0, 0, Long.Parse(text, Globalization.CultureInfo.InvariantCulture))
        End Function

        Friend Shared Function Bool(ByVal Element As XmlElement, ByVal Name As String) As Boolean
            Return String.Equals(Element.GetAttribute(Name), "true", StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Shared Function DateOf(ByVal Element As XmlElement, ByVal Name As String) As DateTime
            Dim text As String = Element.GetAttribute(Name)
            Return If(text.Length = 0, DateTime.MinValue, DateTime.Parse(text, Globalization.CultureInfo.InvariantCulture))
        End Function
    End Class

End Namespace
