' Hosts the SAP connector server and the precalculation RFC server instances added to it, and
' decides on each server exception between a delayed retry and a full shutdown. The reconnect
' window and the attempt count come from the registry, the sleep is the window divided by the
' count, and attempts are counted per thread. When the count is reached, OnStop stops every listed
' instance, then the host, then closes the trace.
Option Strict On
Option Explicit On 

Imports System.Threading
Imports SAP.Connector
Imports com.sap.bi.et.reporting
Imports com.sap.bi.et.precalculation
Imports Microsoft.Win32

Public Class BExServerHost : Inherits SAPServerHost

    Private Const cRegKeyBase As String = "SAP.BusinessExplorer.Analyzer\BW_PRECALC\Servers"
    Private Const cFiveMinutes As Integer = 300000
    Private Const cMaxRestartCount As Integer = 40

    Private pRfcServer As ArrayList

    ''' <summary>
    ''' ThreadStatic gives every calling thread its own attempt counter, starting at 0; nothing
    ''' shown resets it, so attempts add up over the thread's life.
    ''' </summary>
    <ThreadStatic()> _
    Private Shared pRestartCount As Integer

    Public Sub New()
        pRfcServer = New ArrayList()

    End Sub


    Public Sub AddRFCServerInstance(ByVal iName As String, ByVal iProgid As String, ByVal iGWHost As String, ByVal iGWService As String)
        ' Arguments are flag-prefixed strings: -a with the program ID, -g with the gateway host,
        ' -x with the gateway service, then the plain instance name.
        pRfcServer.Add(New BExPreCalcRFCServerImpl(New String() {"-a" & iProgid, "-g" & iGWHost, "-x" & iGWService, iName}, Me))
    End Sub

    Public Overrides Function OnServerException(ByVal iServer As SAP.Connector.SAPServer, ByVal iException As System.Exception) As SAP.Connector.ActionOnServerException
        Dim lreturn As SAP.Connector.ActionOnServerException
        Dim vMaxReconnectCount As Integer = cMaxRestartCount
        Dim vReconnectTime As Integer
        Dim vSleepTime As Integer = 30000

        BExTrace.WriteLine("The connection to the MultiInstance server " & iServer.SAPGatewayHost & " was broken")
        BExTrace.WriteLine("Exception: " & iException.Message)
        Dim regkey As Microsoft.Win32.RegistryKey
        regkey = Registry.ClassesRoot.OpenSubKey("SAP.BusinessExplorer.Analyzer\BW_PRECALC")
        If Not regkey Is Nothing Then

            Try
                ' CBool of a numeric string is True for any non-zero number, so a missing or zero
                ' value falls back to the default.
                If CBool(regkey.GetValue("RECONNECT_TIME", False)) Then
                    vReconnectTime = CInt(regkey.GetValue("RECONNECT_TIME", ""))
                Else
                    vReconnectTime = 1200
                End If
                BExTrace.WriteLine("RECONNECT_TIME. - " & vReconnectTime)

                If CBool(regkey.GetValue("RECONNECT_COUNT", False)) Then
                    vMaxReconnectCount = CInt(regkey.GetValue("RECONNECT_COUNT", ""))
                Else
                    vMaxReconnectCount = cMaxRestartCount
                End If
                BExTrace.WriteLine("RECONNECT_COUNT. - " & vMaxReconnectCount)

            Catch ex As System.Exception

            End Try
            ' If a read throws, values set so far stay; should RECONNECT_TIME fail, vReconnectTime
            ' stays 0 and the sleep below becomes 0.
            regkey.Close()
            ' The reconnect window is spread evenly over the attempts: with defaults, 1200 / 40 *
            ' 1000 gives 30000 ms, matching the value used without a registry key.
            vSleepTime = CInt(vReconnectTime / vMaxReconnectCount * 1000)
        End If

        BExTrace.WriteLine("Sleep Time. - " & vSleepTime)

        ' The counter rises before the sleep, so with a limit of 40, exceptions 1 to 39 return
        ' Retry and the 40th stops the host.
        pRestartCount = pRestartCount + 1
        System.Threading.Thread.Sleep(vSleepTime)
        BExTrace.WriteLine("Trying to reconnect. - " & pRestartCount)
        If pRestartCount < vMaxReconnectCount Then
            Return SAP.Connector.ActionOnServerException.Retry
        Else
            Me.OnStop()
            End
        End If
        Return lreturn
    End Function

    Public Sub OnStop()
        Dim iRfcServer As BExPreCalcRFCServerImpl
        Dim lerror As Exception
        BExTrace.WriteLine("Host will be stopped.")

        For Each iRfcServer In pRfcServer
            Try
                iRfcServer.DoStop()
            Catch lerror
                BExTrace.WriteLine(lerror)
            End Try
        Next
        Me.Stop()
        BExFileUtilities.Dispose()

        BExTrace.WriteLine("Host was stopped.")

        'flush trace files

        System.Diagnostics.Trace.WriteLine("")
        System.Diagnostics.Trace.WriteLine("")

        System.Diagnostics.Trace.Flush()
        System.Diagnostics.Trace.Close()

    End Sub

    Public ReadOnly Property TraceActive() As Boolean
        Get
            Try
                Dim regkey As Microsoft.Win32.RegistryKey
                regkey = Registry.ClassesRoot.OpenSubKey(cRegKeyBase)
                ' Any non-empty Trace value counts as active; a missing key leaves regkey Nothing,
                ' GetValue throws, and the Catch returns False.
                Return CStr(regkey.GetValue("Trace", "")) <> ""
            Catch lerr As System.Exception
                Return False
            End Try
        End Get

    End Property

End Class
