' Starts the precalculation host process: Trace output is routed through a listener to a remote
' trace object reached over IPC, and two RFC server instances are created from the command-line
' arguments. Their clear-trace and stop-host events are wired here, then the host starts and
' console commands are read until quit. The listener needs pRemoteTrace, so InitializeIPC must
' finish before the first trace write.
Option Explicit On 

Imports System.Diagnostics
Imports System.Threading
Imports System.Timers
Imports com.sap.bi.et.reporting
Imports com.sap.bi.et.precalculation
Imports Microsoft.Win32
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc


Module Module1

    Private Const cRegKeyBase As String = "SAP.BusinessExplorer.Analyzer\BW_PRECALC"
    Public WithEvents pHost As BExServerHost
    Private pEventLog As EventLog = New EventLog()

    Private pRfcController As BExPreCalcRFCServerImpl
    Private prfcServer1 As BExPreCalcRFCServerImpl
    Private pInactiveServer As Hashtable = New Hashtable()
    Private pLocklist As Boolean = False

    Private WithEvents pTimer As System.Timers.Timer = New System.Timers.Timer()
    Private pListener As LocalTraceListener
    Public pRemoteTrace As RemoteTraceIPC
    Public pchannel = New System.Runtime.Remoting.Channels.Ipc.IpcChannel()


    Sub Main(ByVal args() As String)
        pHost = New BExServerHost()

        ' args(3) names the instance in every trace line; fewer than four arguments throw here.
        pListener = New LocalTraceListener(args(3))
        Trace.Listeners.Add(pListener)
        InitializeIPC()
        Trace.AutoFlush = True

        pRfcController = New BExPreCalcRFCServerImpl(args, pHost)
        AddHandler pRfcController.clearTrace, AddressOf ClearTrace
        AddHandler pRfcController.stopHost, AddressOf OnStopHost


        'create the new Server instances
        Try
            ' If this second instance fails to construct, the error is traced, startup continues
            ' and prfcServer1 stays Nothing, which the SHOWEXCEL branch checks.
            prfcServer1 = New BExPreCalcRFCServerImpl(args, pHost)
            AddHandler prfcServer1.clearTrace, AddressOf ClearTrace
            AddHandler prfcServer1.stopHost, AddressOf OnStopHost

            Trace.WriteLine("I,612,try to initialize Event Queue")
        Catch lerror As System.Exception
            Trace.WriteLine("E,617,Error initializing Event Queue:" & lerror.Message)
        End Try


        Trace.WriteLine("I,613,All Instances initialized. Host started")

        Trace.WriteLine("Starting Host with 0:" & args(0) & ", 1:" & args(1) & ", 2:" & args(2))
        pHost.Start()
        Trace.WriteLine("Host started")


        Dim cmd As String
        cmd = ""
        ' Only an exact lowercase quit ends the loop, while SHOWEXCEL is matched ignoring case and
        ' toggles the visibility of both instances.
        While cmd <> "quit"
            cmd = Console.ReadLine()
            If (String.Compare(cmd, "SHOWEXCEL", True) = 0) Then
                pRfcController.ToggleVisibleState()
                If Not prfcServer1 Is Nothing Then prfcServer1.ToggleVisibleState()
            End If
            Thread.Sleep(200)
        End While

    End Sub

    Private Sub InitializeIPC()
        ChannelServices.RegisterChannel(pchannel, False)
        Dim regkey As Microsoft.Win32.RegistryKey
        regkey = Registry.ClassesRoot.OpenSubKey(cRegKeyBase)
        Dim ipcPort As String
        ' The port defaults to 9090 when the value is absent; a missing key leaves regkey Nothing
        ' and the GetValue call throws.
        ipcPort = CStr(regkey.GetValue("IpcPort", "9090"))

        ' Registering RemoteTraceIPC as a well-known client type makes the New below return a
        ' proxy to the object at this IPC URL instead of a local instance.
        RemotingConfiguration.RegisterWellKnownClientType(New WellKnownClientTypeEntry(GetType(RemoteTraceIPC), "ipc://localhost:" & ipcPort & "/RemoteTraceIPC.rem"))

        Dim objurl As String
        objurl = ""
        pchannel.CreateMessageSink("ipc://localhost:" & ipcPort & "/RemoteTraceIPC.rem", Nothing, objurl)

        pRemoteTrace = New RemoteTraceIPC()
    End Sub

    Private Sub ClearTrace()
        pRemoteTrace.clearTrace()
    End Sub

    Private Sub OnStopHost()
        pHost.OnStop()
    End Sub
End Module
