' Declares the contract for a function-processing engine: given the caller's IP address, a
' function name and its parameters, it returns a FunctionProcessResponse.
Imports System.Reflection
Public Module mdInterfaces

    '--------------------------------------------------------------------------------------------------
    Public Interface IFunctionProcessorEngine

        '--------------------------------------------------------------------------------------------------
        Function ProcessFunction(ByVal clientIPAddress As String, ByVal functionName As String, ByVal params() As FunctionParameter) As FunctionProcessResponse

    End Interface

End Module
