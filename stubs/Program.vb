' Stand-ins for the two hosts a user starts before the worker:
'   Stubs.exe trace [port]       the trace service: serves RemoteTraceIPC over IPC at localhost:<port>
'                                (default 9090), records the port in the registry as the installed
'                                service does, and prints the trace until Enter.
'   Stubs.exe gateway [service]  the RFC gateway (default sapgw00): takes the servers' connections and
'                                sends each line typed on its input, an RFC function name, to one
'                                registered server in turn, until the input ends.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc
Imports System.Threading
Imports Microsoft.Win32
Imports com.sap.bi.et.precalculation
Imports SAP.Connector

Module Program

    Sub Main(ByVal args() As String)
        Dim setting As String = If(args.Length > 1, args(1), Nothing)
        If args.Length > 0 AndAlso args(0) = "trace" Then
            RunTrace(If(setting, "9090"))
        ElseIf args.Length > 0 AndAlso args(0) = "gateway" Then
            RunGateway(If(setting, "sapgw00"))
        Else
            Console.WriteLine("Usage: Stubs.exe trace [port] | gateway [service]")
        End If
    End Sub

    Private Sub RunTrace(ByVal port As String)
        ChannelServices.RegisterChannel(New IpcChannel("localhost:" & port), False)
        RemotingConfiguration.RegisterWellKnownServiceType(GetType(RemoteTraceIPC), "RemoteTraceIPC.rem", WellKnownObjectMode.Singleton)
        Using key As RegistryKey = Registry.ClassesRoot.CreateSubKey("SAP.BusinessExplorer.Analyzer\BW_PRECALC")
            key.SetValue("IpcPort", port)
            key.Flush()
        End Using
        Console.WriteLine("Trace service on port " & port & "; Enter ends it.")
        Console.ReadLine()
    End Sub

    Private Sub RunGateway(ByVal service As String)
        Dim servers As New List(Of StreamWriter)
        Dim listener As New TcpListener(IPAddress.Loopback, SAPServer.GatewayPort(service))
        listener.Start()
        StartBackground(Sub()
                            Do
                                Dim client As TcpClient = listener.AcceptTcpClient()
                                StartBackground(Sub() Serve(client, servers))
                            Loop
                        End Sub)
        Console.WriteLine("Gateway " & service & " listening; each line typed is sent to a server as an RFC call.")
        Dim nextServer As Integer = 0
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            SyncLock servers
                If servers.Count = 0 Then
                    Console.WriteLine("No server registered.")
                Else
                    nextServer = (nextServer + 1) Mod servers.Count
                    servers(nextServer).WriteLine(line)
                End If
            End SyncLock
            line = Console.ReadLine()
        End While
    End Sub

    ''' <summary>Registers a server under its program ID and keeps it until its connection ends.</summary>
    Private Sub Serve(ByVal client As TcpClient, ByVal servers As List(Of StreamWriter))
        Dim reader As New StreamReader(client.GetStream())
        Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True}
        Dim programId As String = reader.ReadLine()
        Console.WriteLine(programId & " registered")
        SyncLock servers
            servers.Add(writer)
        End SyncLock
        Try
            While reader.ReadLine() IsNot Nothing
            End While
        Catch ex As IOException
        End Try
        SyncLock servers
            servers.Remove(writer)
        End SyncLock
        Console.WriteLine(programId & " disconnected")
    End Sub

    Private Sub StartBackground(ByVal work As ThreadStart)
        Dim thread As New Thread(work)
        thread.IsBackground = True
        thread.Start()
    End Sub

End Module
