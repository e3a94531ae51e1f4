' Trace listener that forwards every Write and WriteLine message, prefixed with the instance name
' and a colon, to the shared pRemoteTrace object, swallowing any failure of that call.
Imports System

Public Class LocalTraceListener : Inherits System.Diagnostics.TraceListener
    Private pinstancename As String
    Public Overrides Sub Write(ByVal message As String)
        Try
            pRemoteTrace.addTrace(pinstancename & ":" & message)
        Catch lerr As System.Exception

        End Try
    End Sub
    Public Overrides Sub WriteLine(ByVal message As String)
        Try
            pRemoteTrace.addTrace(pinstancename & ":" & message)
        Catch lerr As System.Exception

        End Try
    End Sub
    Public Sub New(ByVal iName As String)
        MyBase.New()
        pinstancename = iName
    End Sub

End Class
