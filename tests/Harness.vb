Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A program of this project run under Mono, as the README starts it.</summary>
Public Class Running : Implements IDisposable
    ''' <summary>
    ''' Public so that tests can write commands to the program's input, wait for it to exit and read
    ''' its exit code.
    ''' </summary>
    Public ReadOnly Process As Process
    ''' <summary>
    ''' Gathers every output line. The output handler fills it on another thread while Shows reads
    ''' it, so both lock it.
    ''' </summary>
    Private ReadOnly pOutput As New StringBuilder()

    Public Sub New(ByVal program As String, ByVal arguments As String)
        ' Runs the named assembly under mono from the test's own output directory, with the
        ' arguments after a space.
        Dim info As New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, program) & " " & arguments)
        info.UseShellExecute = False
        ' Quit writes commands to standard input and Shows reads standard output, so both streams
        ' are redirected.
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        Process = Process.Start(info)
        AddHandler Process.OutputDataReceived, Sub(sender, e)
                                                   SyncLock pOutput
                                                       pOutput.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        ' The handler is attached before reading starts, so every line reaches pOutput.
        Process.BeginOutputReadLine()
    End Sub

    ''' <summary>Waits up to 20 seconds for the text to stand the given number of times in the output.</summary>
    Public Function Shows(ByVal text As String, Optional ByVal times As Integer = 1) As Boolean
        ' 200 tries with a 100 ms sleep after each failed one gives the 20 seconds.
        For attempt As Integer = 1 To 200
            SyncLock pOutput
                Dim output As String = pOutput.ToString()
                ' Counts occurrences from how much shorter the output gets once the text is
                ' removed. For example, text "ab" in "abxab" leaves "x": 5 minus 1 is 4, which is
                ' at least 2 times 2, so two occurrences are found.
                If output.Length - output.Replace(text, "").Length >= text.Length * times Then Return True
            End SyncLock
            Thread.Sleep(100)
        Next
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Tests that already quit the program leave nothing to kill.
        If Not Process.HasExited Then Process.Kill()
    End Sub
End Class

''' <summary>The test's own gateway: a loopback listener that takes the servers' connections.</summary>
Public Class TestGateway : Implements IDisposable
    ''' <summary>
    ''' Port 0 lets the system pick a free loopback port, and Port reads it back once the listener
    ''' has started.
    ''' </summary>
    Private ReadOnly pListener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly pConnections As New List(Of TcpClient)

    Public Sub New()
        pListener.Start()
    End Sub

    Public ReadOnly Property Port() As Integer
        Get
            Return CType(pListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Takes the next server's connection and checks the program ID it registers with.</summary>
    Public Function Accept(ByVal programId As String) As StreamReader
        ' An asynchronous accept lets the wait give up after 20 seconds instead of blocking the
        ' test forever.
        Dim pending = pListener.AcceptTcpClientAsync()
        Assert.True(pending.Wait(20000), "no server connected")
        pConnections.Add(pending.Result)
        ' A later ReadLine on this connection fails after 20 seconds instead of hanging.
        pending.Result.ReceiveTimeout = 20000
        Dim connection As New StreamReader(pending.Result.GetStream())
        ' A server's first line is its program ID, sent right after it connects.
        Assert.Equal(programId, connection.ReadLine())
        Return connection
    End Function

    Public Shared Sub Send(ByVal connection As StreamReader, ByVal rfcFunction As String)
        ' Each RFC call is one LF-ended line, which the server reads with ReadLine. It is written
        ' to the base stream because a StreamReader cannot write.
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(rfcFunction & vbLf)
        connection.BaseStream.Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the connections ends each server's read loop.
        pConnections.ForEach(Sub(connection) connection.Close())
        pListener.Stop()
    End Sub
End Class

Public Module Harness
    Public Const BwPrecalcKey As String = "SAP.BusinessExplorer.Analyzer\BW_PRECALC"

    Public Sub SetSetting(ByVal name As String, ByVal value As Object, Optional ByVal subKey As String = "")
        ' subKey is appended as it stands, so it must start with a backslash: "\Servers" opens
        ' BW_PRECALC\Servers. CreateSubKey also opens a key that already exists.
        Using key As RegistryKey = Registry.ClassesRoot.CreateSubKey(BwPrecalcKey & subKey)
            key.SetValue(name, value)
            key.Flush()
        End Using
    End Sub

    ''' <summary>The trace stand-in on a test port; it points IpcPort at itself.</summary>
    Public Function StartTrace() As Running
        Dim traceService As New Running("Stubs.exe", "trace 9191")
        ' That line is printed only after the channel and the registry value are set up.
        Assert.True(traceService.Shows("Trace service on port 9191"))
        Return traceService
    End Function

    Public Function StartWorker(ByVal gatewayService As String) As Running
        ' SAPServer reads -a as the program ID, -g as the gateway host and -x as the gateway
        ' service, each by its prefix.
        Return New Running("BExPrecalcWorker.exe", "-aBEXPRECALC -glocalhost -x" & gatewayService & " Worker1")
    End Function

    Public Sub Quit(ByVal worker As Running)
        ' Only the exact lowercase "quit" ends the worker; the ShowExcel test sends "QUIT" and
        ' shows that it does not.
        worker.Process.StandardInput.WriteLine("quit")
        Assert.True(worker.Process.WaitForExit(20000))
        Assert.Equal(0, worker.Process.ExitCode)
    End Sub
End Module
