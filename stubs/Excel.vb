' Stand-in for Excel's automation object ("Excel.Application"): it has no window and prints when
' its window would be shown or hidden.
Imports System.Runtime.InteropServices

<ProgId("Excel.Application")>
Public Class ExcelApplication
    Private pVisible As Boolean

    Public Property Visible() As Boolean
        Get
            Return pVisible
        End Get
        Set(ByVal value As Boolean)
            pVisible = value
            Console.WriteLine("Excel window " & If(value, "shown", "hidden"))
        End Set
    End Property
End Class
