Imports System.IO
Imports Microsoft.Win32
Imports SAP.Connector
Imports Xunit
Imports BExPrecalcWorker

Public Class WorkerTests

    <Fact>
    Public Sub StartTracesTheStartupLinesAndRegistersBothInstances()
        ' The trace service starts before the worker, so IpcPort points at it by the time the
        ' worker reads it.
        Using traceService = StartTrace(), gateway As New TestGateway(), worker = StartWorker(CStr(gateway.Port))
            ' The worker registers two server instances under the same program ID, so the gateway
            ' accepts twice.
            gateway.Accept("BEXPRECALC")
            gateway.Accept("BEXPRECALC")
            Assert.True(traceService.Shows("Worker1:I,613,All Instances initialized. Host started"))
            Assert.True(traceService.Shows("Worker1:Host started"))
            Quit(worker)
        End Using
    End Sub

    <Fact>
    Public Sub ShowExcelInAnyCaseTogglesBothWindowsAndOnlyExactQuitEnds()
        Using traceService = StartTrace(), gateway As New TestGateway(), worker = StartWorker(CStr(gateway.Port))
            worker.Process.StandardInput.WriteLine("showexcel")
            Assert.True(worker.Shows("Excel window shown", 2))
            worker.Process.StandardInput.WriteLine("SHOWEXCEL")
            Assert.True(worker.Shows("Excel window hidden", 2))
            worker.Process.StandardInput.WriteLine("QUIT")
            ' The worker must still be running one second after the uppercase "QUIT".
            Assert.False(worker.Process.WaitForExit(1000))
            Quit(worker)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTraceServiceTheWorkerStillStartsAndQuits()
        ' Nothing listens on 9198, so the worker must start and quit with its trace service
        ' unreachable. The value stays until the next StartTrace writes 9191.
        SetSetting("IpcPort", "9198")
        Using gateway As New TestGateway(), worker = StartWorker(CStr(gateway.Port))
            gateway.Accept("BEXPRECALC")
            gateway.Accept("BEXPRECALC")
            Quit(worker)
        End Using
    End Sub

    <Fact>
    Public Sub DoClearTraceClearsTheTraceService()
        Using traceService = StartTrace(), gateway As New TestGateway(), worker = StartWorker(CStr(gateway.Port))
            Dim connection As StreamReader = gateway.Accept("BEXPRECALC")
            ' The call is sent only after the startup has been traced.
            Assert.True(traceService.Shows("Worker1:Host started"))
            ' CallByName runs DoClearTrace on the server, which raises the clearTrace event.
            TestGateway.Send(connection, "DoClearTrace")
            Assert.True(traceService.Shows("Trace cleared"))
            Quit(worker)
        End Using
    End Sub

    <Fact>
    Public Sub DoStopHostStopsTheHostAndClosesBothConnections()
        Using traceService = StartTrace(), gateway As New TestGateway(), worker = StartWorker(CStr(gateway.Port))
            Dim first As StreamReader = gateway.Accept("BEXPRECALC")
            Dim second As StreamReader = gateway.Accept("BEXPRECALC")
            TestGateway.Send(first, "DoStopHost")
            ' ReadLine returns null once the worker closes its side. Both return null, so a stop
            ' sent to one instance ends both connections.
            Assert.Null(first.ReadLine())
            Assert.Null(second.ReadLine())
            ' The two lines must be adjacent and in this order.
            Assert.True(traceService.Shows("Worker1:Host will be stopped." & vbLf & "Worker1:Host was stopped."))
            Quit(worker)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutGatewayTheWorkerStopsItselfAtTheLastReconnect()
        ' RECONNECT_TIME 1 with RECONNECT_COUNT 1 makes the worker give up after a single sleep of
        ' about one second.
        SetSetting("RECONNECT_TIME", 1)
        SetSetting("RECONNECT_COUNT", 1)
        ' GatewayPort turns sapgw99 into port 3399, and the test starts no gateway, so every
        ' connection attempt fails.
        Using traceService = StartTrace(), worker = StartWorker("sapgw99")
            ' Under Mono the process can't end while its main thread waits on an open input pipe.
            worker.Process.StandardInput.Close()
            ' The worker ends by itself after its last reconnect.
            Assert.True(worker.Process.WaitForExit(20000))
            Assert.True(traceService.Shows("Worker1:Host was stopped."))
        End Using
    End Sub

    <Fact>
    Public Sub OnServerExceptionSleepsItsShareOfTheReconnectTimeThenRetries()
        Dim host As New BExServerHost()
        ' Only the gateway host is given. The server is never run; it is only handed to
        ' OnServerException.
        Dim server As New SAPServer(New String() {"-glocalhost"}, host)
        Dim log As New StringWriter()
        Dim listener As New TextWriterTraceListener(log)
        ' BExTrace writes through Trace, so this listener captures the host's trace lines.
        Trace.Listeners.Add(listener)
        Try
            SetSetting("RECONNECT_TIME", 1)
            SetSetting("RECONNECT_COUNT", 5)
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Assert.Equal(ActionOnServerException.Retry, host.OnServerException(server, New IOException("broken")))
            ' One second spread over 5 attempts gives 200 ms; 190 leaves room for timer slack.
            Assert.InRange(watch.ElapsedMilliseconds, 190, 5000)
            Assert.Contains("Sleep Time. - 200", log.ToString())

            ' A missing RECONNECT_TIME falls back to 1200 seconds.
            Using key As RegistryKey = Registry.ClassesRoot.OpenSubKey(BwPrecalcKey, True)
                key.DeleteValue("RECONNECT_TIME")
            End Using
            ' With no RECONNECT_TIME the host uses 1200 seconds: 1,200,000 ms over 12000 attempts
            ' gives 100 ms.
            SetSetting("RECONNECT_COUNT", 12000)
            Assert.Equal(ActionOnServerException.Retry, host.OnServerException(server, New IOException("broken")))
            Assert.Contains("Sleep Time. - 100", log.ToString())

            ' RECONNECT_COUNT 0 falls back to 40 attempts.
            SetSetting("RECONNECT_TIME", 2)
            ' Count 0 is replaced by 40 attempts: 2 seconds over 40 gives 50 ms.
            SetSetting("RECONNECT_COUNT", 0)
            Assert.Equal(ActionOnServerException.Retry, host.OnServerException(server, New IOException("broken")))
            Assert.Contains("RECONNECT_COUNT. - 40", log.ToString())
            Assert.Contains("Sleep Time. - 50", log.ToString())
        Finally
            ' Removing the listener keeps later tests' trace out of this writer.
            Trace.Listeners.Remove(listener)
        End Try
    End Sub

    <Fact>
    Public Sub TraceActiveOnlyForANonEmptyTraceValue()
        Dim host As New BExServerHost()
        ' The False argument means this does not throw when the key is missing.
        Registry.ClassesRoot.DeleteSubKeyTree(BwPrecalcKey & "\Servers", False)
        Assert.False(host.TraceActive)
        SetSetting("Trace", "", "\Servers")
        Assert.False(host.TraceActive)
        SetSetting("Trace", "1", "\Servers")
        Assert.True(host.TraceActive)
    End Sub

    <Fact>
    Public Sub AddedInstanceRegistersAtTheGatewayAndOnStopClosesIt()
        Using gateway As New TestGateway()
            Dim host As New BExServerHost()
            ' The service is a plain port number, which GatewayPort returns unchanged.
            host.AddRFCServerInstance("Instance1", "PROGID1", "localhost", CStr(gateway.Port))
            host.Start()
            Dim connection As StreamReader = gateway.Accept("PROGID1")
            ' Stopping the host closes the instance's connection, so the gateway reads null.
            host.OnStop()
            Assert.Null(connection.ReadLine())
        End Using
    End Sub

End Class
