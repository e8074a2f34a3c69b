Imports TcpIpComLogic
Imports TcpIpComLogic.mdInterfaces
Imports TcpIpComLogic.mdEnums

Public Class FakeFunctionProcessorEngine
    Implements IFunctionProcessorEngine

    ''' <summary>
    ''' Echoes the call back as an Ok response whose text names the function and then lists each
    ''' parameter's name and value in array order.
    ''' </summary>
    Public Function ProcessFunction(ByVal clientIPAddress As String, ByVal functionName As String, ByVal params() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse Implements TcpIpComLogic.mdInterfaces.IFunctionProcessorEngine.ProcessFunction
        Dim prmStr As String = "Function name: " & functionName & " Parameters: "

        ' With an empty array the text ends right after "Parameters: ".
        For Each it As FunctionParameter In params
            prmStr &= " Name: " & it.GetName & " Value: " & it.GetValue
        Next

        Return New FunctionProcessResponse(FunctionProcessResultType.Result_Ok, prmStr)

    End Function
End Class
