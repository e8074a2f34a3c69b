''' <summary>
''' GetInstance hands out one shared instance. Ids start at 1 and are unique across all clients
''' and threads.
''' </summary>
Public Class FunctionIdsFactory
    Private Shared ReadOnly prvInstance As New FunctionIdsFactory
    Private prvLastFunctionId As Integer
    Private Sub New()

    End Sub
    Public Shared Function GetInstance() As FunctionIdsFactory
        Return prvInstance
    End Function
    Public Function GetNextFunctionId() As Integer
        Return System.Threading.Interlocked.Increment(prvLastFunctionId)
    End Function
End Class
