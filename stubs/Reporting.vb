' Stand-in for the reporting library (com.sap.bi.et.reporting): its trace writes through
' System.Diagnostics.Trace; its file utilities hold no files here.
Namespace com.sap.bi.et.reporting

    Public Class BExTrace
        Public Shared Sub WriteLine(ByVal message As String)
            Trace.WriteLine(message)
        End Sub

        Public Shared Sub WriteLine(ByVal exception As Exception)
            Trace.WriteLine(exception.ToString())
        End Sub
    End Class

    Public Class BExFileUtilities
        Public Shared Sub Dispose()
        End Sub
    End Class

End Namespace
