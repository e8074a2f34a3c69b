''' <summary>
''' Runs each validated function call on its own background thread by passing the call's client IP,
''' name and parameters to a pluggable engine, then writes the outcome back into the call. Callers
''' get the one shared object from GetInstance, assign ProcessorEngine, then call ProcessFunction,
''' which checks the call and returns at once. StartProcessingFunction and EndProcessingFunction are
''' raised on the worker thread around the engine call, so handlers that touch UI controls must
''' marshal back to the UI thread themselves.
''' </summary>
Public Class FunctionsProcessor
    ''' <summary>
    ''' Created lazily by GetInstance; with the constructor private, GetInstance is the only way to
    ''' get an object.
    ''' </summary>
    Private Shared prvInstance As FunctionsProcessor
    Private prvProcessorEngine As mdInterfaces.IFunctionProcessorEngine
    Public Event StartProcessingFunction(ByVal whatFunction As FunctionCall)
    Public Event EndProcessingFunction(ByVal whatFunction As FunctionCall)
    Public Property ProcessorEngine() As mdInterfaces.IFunctionProcessorEngine
        Get
            Return prvProcessorEngine
        End Get
        Set(ByVal value As mdInterfaces.IFunctionProcessorEngine)
            prvProcessorEngine = value
        End Set
    End Property
    Private Sub New()

    End Sub
    Public Shared Function GetInstance() As FunctionsProcessor
        If prvInstance Is Nothing Then
            prvInstance = New FunctionsProcessor
        End If
        Return prvInstance
    End Function

    ''' <summary>
    ''' The checks run in a fixed order, so a call that is both incomplete and already processed is
    ''' reported as incomplete; any failed check throws before a thread is created.
    ''' </summary>
    Public Sub ProcessFunction(ByVal whatFunction As FunctionCall)
        If whatFunction Is Nothing Then
            Throw New Exception("Failed to process function!" & vbCrLf & "Reason: No function specified.")
        End If
        If Not whatFunction.GetIsCallComplete Then
            Throw New Exception("Failed to process function!" & vbCrLf & "Reason: Function call is incomplete.")
        End If
        If whatFunction.GetIsCallInError Then
            Throw New Exception("Failed to process function!" & vbCrLf & "Reason: Function call is invalid.")
        End If
        If whatFunction.GetIsProcessed Then
            Throw New Exception("Failed to process function!" & vbCrLf & "Reason: Function already processed.")
        End If
        If prvProcessorEngine Is Nothing Then
            Throw New Exception("Failed to process function!" & vbCrLf & "Reason: Processor engine not set.")
        End If

        ' ProcessFunction returns as soon as the thread starts; completion is signalled only by
        ' EndProcessingFunction.
        Dim thdWorker As New System.Threading.Thread(AddressOf StartProcessingFunctionInt)
        thdWorker.Start(whatFunction)

    End Sub
    Private Sub StartProcessingFunctionInt(ByVal whatFunction As Object)
        Dim func As FunctionCall = CType(whatFunction, FunctionCall)
        RaiseEvent StartProcessingFunction(func)
        Dim resp As FunctionProcessResponse = Nothing
        Dim err As Exception = Nothing
        Try
            resp = prvProcessorEngine.ProcessFunction(func.GetClientIP, func.GetFunctionName, func.GetFunctionParams())
        Catch ex As Exception
            err = ex
        End Try
        ' An engine exception becomes a Result_Err response carrying the exception message, so the
        ' call is still marked processed and EndProcessingFunction still fires.
        If err IsNot Nothing Then
            resp = New FunctionProcessResponse(FunctionProcessResultType.Result_Err, err.Message)
        End If

        ' Success is True only for Result_Ok; the result message is passed on whatever the
        ' outcome.
        func.FunctionProcessed(resp.GetResultType = FunctionProcessResultType.Result_Ok, resp.GetResultMessage)
        RaiseEvent EndProcessingFunction(func)


    End Sub

End Class
