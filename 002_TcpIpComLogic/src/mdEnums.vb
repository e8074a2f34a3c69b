''' <summary>
''' Defines the text tags and enum values of the packet protocol. The parsing code that uses these
''' tags matches them case-insensitively.
''' </summary>
Public Module mdEnums
    ''' <summary>
    ''' A request packet opens with one of these two headers and closes with one of the next two;
    ''' MessagePacket reads the closing tag to decide whether more packets follow.
    ''' </summary>
    Public Const StartFunctionMsgHeader As String = "<START_FUNC>"
    Public Const StartFragmentMsgHeader As String = "<START_FRAG>"
    Public Const EndFunctionMsgHeader As String = "<END_FUNC>"
    Public Const EndFragmentMsgHeader As String = "<END_FRAG>"
    ''' <summary>
    ''' These enclose the numeric function id and, in fragments, the sequence number; each must sit
    ''' directly after the header.
    ''' </summary>
    Public Const Function_Id As String = "<ID>"
    Public Const End_Function_Id As String = "</ID>"
    Public Const Sequence_Id As String = "<SEQ_ID>"
    Public Const End_Sequence_Id As String = "</SEQ_ID>"
    Public Const StartResponseMsgHeader As String = "<START_RESPONSE_INIT>"
    Public Const StartResponseFragmentMsgHeader As String = "<START_RESPONSE_FRAG>"
    Public Const EndResponseMsgHeader As String = "<END_RESPONSE>"
    Public Const EndResponseFragmentMsgHeader As String = "<END_RESPONSE_FRAG>"
    Public Const FunctionIdRequest As String = "<FUNCTION_ID_REQUEST>"
    Public Const FunctionIdReturnStart As String = "<FUNCTION_ID>"
    Public Const FunctionIdReturnEnd As String = "</FUNCTION_ID>"
    Public Const FunctionNameStart As String = "<FUNCTION_NAME>"
    Public Const FunctionNameEnd As String = "</FUNCTION_NAME>"
    Public Const FunctionParamStart As String = "<PARAMETER>"
    Public Const FunctionParamEnd As String = "</PARAMETER>"
    Public Const FunctionCallOkStart As String = "<CALL_OK>"
    Public Const FunctionCallOkEnd As String = "</CALL_OK>"
    Public Const FunctionCallErrStart As String = "<CALL_ERR>"
    Public Const FunctionCallErrEnd As String = "</CALL_ERR>"
    Public Const FunctionParamNameStart As String = "<PARAM_NAME>"
    Public Const FunctionParamNameEnd As String = "</PARAM_NAME>"
    Public Const FunctionParamValueStart As String = "<PARAM_VALUE>"
    Public Const FunctionParamValueEnd As String = "</PARAM_VALUE>"

    Public Const Error_Response_Start As String = "<ERROR>"
    Public Const Error_Response_End As String = "</ERROR>"
    Public Const InvalidPacketResponse As String = "Invalid Packet"
    Public Const InvalidFunctionIdResponse As String = "Invalid function id"

    ''' <summary>
    ''' In the parsing shown, only ErrorMsg is ever set explicitly; Fragment, being 0, is also the
    ''' default value of an unassigned field of this type.
    ''' </summary>
    Public Enum MessageType
        Fragment
        Complete
        ErrorMsg
    End Enum
    ''' <summary>
    ''' FunctionsProcessor treats only Result_Ok as success and reports engine exceptions as
    ''' Result_Err.
    ''' </summary>
    Public Enum FunctionProcessResultType
        Result_Ok = 0
        Result_Err = -1
    End Enum
End Module
