' Stand-in for the RFC connector library (SAP.Connector) and its gateway connection: each server
' connects over TCP to its gateway, sends its program ID as one line, then runs each line it
' receives as the name of one of its public methods (an RFC call).
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Namespace SAP.Connector

    Public Enum ActionOnServerException
        Retry
        [Stop]
    End Enum

    Public Class SAPServer
        Private pProgramId As String
        Private pGatewayHost As String
        Private pGatewayService As String
        Private pClient As TcpClient
        Private pStopped As Boolean

        Public Sub New(ByVal args() As String, ByVal host As SAPServerHost)
            For Each arg As String In args
                If arg.StartsWith("-a") Then pProgramId = arg.Substring(2)
                If arg.StartsWith("-g") Then pGatewayHost = arg.Substring(2)
                If arg.StartsWith("-x") Then pGatewayService = arg.Substring(2)
            Next
            host.Servers.Add(Me)
        End Sub

        Public ReadOnly Property SAPGatewayHost() As String
            Get
                Return pGatewayHost
            End Get
        End Property

        ''' <summary>The gateway's port: service sapgwNN is port 33NN, a number is the port.</summary>
        Public Shared Function GatewayPort(ByVal service As String) As Integer
            If service.StartsWith("sapgw") Then Return 3300 + CInt(service.Substring(5))
            Return CInt(service)
        End Function

        Public Sub [Stop]()
            pStopped = True
            If pClient IsNot Nothing Then pClient.Close()
        End Sub

        Friend Sub Run(ByVal host As SAPServerHost)
            Do Until pStopped
                Try
                    pClient = New TcpClient(pGatewayHost, GatewayPort(pGatewayService))
                    Dim stream As NetworkStream = pClient.GetStream()
                    Dim writer As New StreamWriter(stream)
                    writer.WriteLine(pProgramId)
                    writer.Flush()
                    Dim reader As New StreamReader(stream)
                    Dim line As String = reader.ReadLine()
                    While line IsNot Nothing
                        CallByName(Me, line.Trim(), CallType.Method)
                        line = reader.ReadLine()
                    End While
                    Throw New IOException("The gateway closed the connection.")
                Catch ex As Exception
                    ' A stopped server, or one whose process is ending, asks nothing.
                    If pStopped OrElse Environment.HasShutdownStarted Then Exit Do
                    ' The host decides on one broken connection at a time: two threads ending the
                    ' process at once can hang Mono.
                    SyncLock host
                        If host.OnServerException(Me, ex) <> ActionOnServerException.Retry Then Exit Do
                    End SyncLock
                End Try
            Loop
        End Sub
    End Class

    Public Class SAPServerHost
        Friend ReadOnly Servers As New List(Of SAPServer)

        ''' <summary>Runs each registered server on its own background thread.</summary>
        Public Sub Start()
            For Each server As SAPServer In Servers
                Dim thread As New Thread(Sub() server.Run(Me))
                thread.IsBackground = True
                thread.Start()
            Next
        End Sub

        Public Sub [Stop]()
            For Each server As SAPServer In Servers
                server.Stop()
            Next
        End Sub

        Public Overridable Function OnServerException(ByVal server As SAPServer, ByVal exception As Exception) As ActionOnServerException
            Return ActionOnServerException.Stop
        End Function
    End Class

End Namespace
