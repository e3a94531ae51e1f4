' Stand-in for the trace service's remote object (com.sap.bi.et.precalculation.RemoteTraceIPC):
' it keeps the trace it is sent and prints each line.
Namespace com.sap.bi.et.precalculation

    Public Class RemoteTraceIPC : Inherits MarshalByRefObject
        Private ReadOnly pLines As New List(Of String)

        Public Sub addTrace(ByVal message As String)
            SyncLock pLines
                pLines.Add(message)
                Console.WriteLine(message)
            End SyncLock
        End Sub

        ''' <summary>The service keeps its one instance, and so its trace, for as long as it runs.</summary>
        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        Public Sub clearTrace()
            SyncLock pLines
                Console.WriteLine("Trace cleared: " & pLines.Count & " lines removed.")
                pLines.Clear()
            End SyncLock
        End Sub
    End Class

End Namespace
