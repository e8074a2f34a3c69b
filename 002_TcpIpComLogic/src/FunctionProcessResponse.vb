''' <summary>
''' What an engine returns for a call: Result_Ok with the reply body, or any other value with the
''' error text.
''' </summary>
Public Class FunctionProcessResponse
    Private prvResultType As FunctionProcessResultType
    Private prvResultMessage As String
    Public ReadOnly Property GetResultType As FunctionProcessResultType
        Get
            Return prvResultType
        End Get
    End Property
    Public ReadOnly Property GetResultMessage As String
        Get
            Return prvResultMessage
        End Get
    End Property
    Public Sub New(ByVal whatResultType As FunctionProcessResultType, ByVal whatMessage As String)
        prvResultType = whatResultType
        prvResultMessage = whatMessage
    End Sub
End Class
