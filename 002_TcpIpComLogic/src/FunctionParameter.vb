''' <summary>
''' One parameter of a function call: the PARAM_NAME and PARAM_VALUE texts as they were received.
''' </summary>
Public Class FunctionParameter
    Private prvName As String
    Private prvValue As String
    Public ReadOnly Property GetName As String
        Get
            Return prvName
        End Get
    End Property
    Public ReadOnly Property GetValue As String
        Get
            Return prvValue
        End Get
    End Property
    Public Sub New(ByVal whatName As String, ByVal whatValue As String)
        prvName = whatName
        prvValue = whatValue
    End Sub
End Class
