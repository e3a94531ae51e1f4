Imports SAP.Connector

Namespace Global.com.sap.bi.et.precalculation

    ''' <summary>
    ''' One RFC server instance with its own Excel. Its RFC functions raise the events that the
    ''' worker handles: clearing the remote trace and stopping the host.
    ''' </summary>
    Public Class BExPreCalcRFCServerImpl : Inherits SAPServer

        Private pExcel As Object

        Public Event clearTrace()
        Public Event stopHost()

        Public Sub New(ByVal args() As String, ByVal host As SAPServerHost)
            MyBase.New(args, host)
            pExcel = CreateObject("Excel.Application")
        End Sub

        Public Sub DoClearTrace()
            RaiseEvent clearTrace()
        End Sub

        Public Sub DoStopHost()
            RaiseEvent stopHost()
        End Sub

        Public Sub ToggleVisibleState()
            pExcel.Visible = Not pExcel.Visible
        End Sub

        Public Sub DoStop()
            MyBase.Stop()
        End Sub

    End Class

End Namespace
