' Stand-in for SourceCode.K2CSC.Client, the workflow server's client connection. It hands each
' request to the stand-in server (WorkflowServer.ServerHost) in the same process.
Imports WorkflowServer

Namespace SourceCode.K2CSC

    Public Class Client
        Private ReadOnly m_Name As String
        Private m_Host As ServerHost

        Public Sub New(ByVal Name As String)
            m_Name = Name
        End Sub

        ''' <summary>
        ''' Opens no network connection and ignores ConnectionString: it only checks Server and Port
        ''' against the host that ServerHost.Load returns.
        ''' </summary>
        Public Function Connect(ByVal Server As String, ByVal Port As Integer, ByVal ConnectionString As String) As ArchiveX
            Dim host As ServerHost = ServerHost.Load()
            If Not String.Equals(host.Name, Server, StringComparison.OrdinalIgnoreCase) OrElse host.Port <> Port Then
                Throw New Exception("Could not connect to the server '" & Server & "' on port " & Port & ".")
            End If
            m_Host = host
            Dim reply As New ArchiveX
            reply.AddVersion(Version)
            reply.Update()
            Return reply
        End Function

        Public ReadOnly Property Version() As SByte
            Get
                Return If(m_Host Is Nothing, CSByte(0), m_Host.ClientVersion)
            End Get
        End Property

        Public Function [Call](ByVal Request As ArchiveX, ByVal App As Short) As ArchiveX
            If m_Host Is Nothing Then Throw New Exception("The client is not connected.")
            Return m_Host.Execute(Request)
        End Function

        Public Sub Close()
            m_Host = Nothing
        End Sub
    End Class

End Namespace
