Imports TcpIpComLogic
Imports TcpIpComLogic.mdInterfaces
Imports TcpIpComLogic.mdEnums

Public Class FakeFunctionProcessorEngine
    Implements IFunctionProcessorEngine

    Public Function ProcessFunction(ByVal clientIPAddress As String, ByVal functionName As String, ByVal params() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse Implements TcpIpComLogic.mdInterfaces.IFunctionProcessorEngine.ProcessFunction
        Dim prmStr As String = "Function name: " & functionName & " Parameters: "
        Dim response As TcpIpComLogic.FunctionProcessResponse

        For Each it As FunctionParameter In params
            prmStr &= " Name: " & it.GetName & " Value: " & it.GetValue
        Next

        response = New FunctionProcessResponse(FunctionProcessResultType.Result_Ok, prmStr)

        Return response

    End Function
End Class
