' Carries text-named function calls from a TCP/IP client to an Exchange mailbox through one
' ExchangeConnector. It turns flat name/value parameter lists into connector calls, and turns the
' results back into strings of RESULTPARAM elements. ProcessFunction matches the function name and
' hands the parameters to one private handler. That handler scans them by name, validates the text
' and converts it into dates, minutes and enum integers. It then calls the connector and reports a
' caught exception as RESULT_ERR with the exception's message. prvConnector is the state every
' handler shares. CONNECTTOMAILBOX has to succeed first, because every mailbox handler answers
' NOT_CONNECTED_TO_MAILBOX while it is Nothing, and DISCONNECTMAILBOX empties it again. LOGMESSAGE
' is the only function that works without a connection, and AddProperty escapes each value and
' leaves out blank ones.
Imports System.Xml
Imports TcpIpComLogic
Imports TcpIpComLogic.mdEnums.FunctionProcessResultType
Imports Microsoft.Exchange.WebServices.Data

''' <summary>
''' One instance holds at most one mailbox connection at a time. Every call made through the same
''' instance works on that connection, and a new CONNECTTOMAILBOX replaces it unless it names the
''' same mailbox.
''' </summary>
Public Class ExchangeFunctionProcessorEngine
    Implements mdInterfaces.IFunctionProcessorEngine

    ''' <summary>
    ''' Sent back as the response value, with RESULT_ERR, for any function name that no Case in
    ''' ProcessFunction matches.
    ''' </summary>
    Private Const FUNCTION_NOT_FOUND As String = "ERR_FUNCTION_NOT_FOUND"
    ''' <summary>
    ''' Assigned only in ConnectToMailbox and set back to Nothing only in DisconnectMailbox. Nothing
    ''' is the "not connected" state that the mailbox handlers check before doing anything else.
    ''' </summary>
    Private prvConnector As ExchangeConnector

#Region "Interface methods"
    ''' <summary>
    ''' Matching ignores case and surrounding whitespace, so " getContacts " reaches GETCONTACTS.
    ''' Names must otherwise match exactly: GETCONTACT and GETCONTACTS are different functions, and
    ''' a near miss such as GETCONTACTSX falls through to Case Else.
    ''' </summary>
    Public Function ProcessFunction(ByVal clientIPAddress As String, ByVal functionName As String, ByVal params() As FunctionParameter) As TcpIpComLogic.FunctionProcessResponse Implements mdInterfaces.IFunctionProcessorEngine.ProcessFunction

        ' Without this guard the Trim below would throw on a missing name. With it, a Nothing name
        ' becomes "", which no Case matches, so the caller gets the FUNCTION_NOT_FOUND error.
        If functionName Is Nothing Then functionName = ""

        functionName = functionName.Trim().ToUpper()
        Select Case functionName
            Case "CONNECTTOMAILBOX"
                Return ConnectToMailbox(params)

            Case "ADDCONTACT"
                Return AddContact(params)

            Case "GETCONTACTS"
                Return GetContacts(params)

            Case "GETCONTACT"
                Return GetContactById(params)

            Case "SAVECONTACT"
                Return SaveContact(params)

            Case "DISCONNECTMAILBOX"
                Return DisconnectMailbox()
            Case "DELETEITEM"
                Return DeleteItem(params)

            Case "ADDAPOINTMENT"
                Return AddAppointment(params)

            Case "SAVEAPPOINTMENT"
                Return SaveAppointment(params)

            Case "OVERWRITEAPPOINTMENTDATE"
                Return OverwriteAppointmentDateTime(params)

            Case "APPOINTMENTSFROMCALENDAR"
                Return GetAppointmentsFromCalendar(params)

            Case "NEWAPPOINTMENTSFROMCALENDAR"
                Return GetNewAppointmentsFromCalendar(params)

            Case "APPOINTMENTIDMATCH"
                ' The client name APPOINTMENTIDMATCH reaches the handler that passes an
                ' EXCHANGE_ID and a PCC_ID to the connector's AddGaltaFenIdToAppointment.
                Return AddGaltaFenIdForAppointment(params)

            Case "LOGMESSAGE"
                ' This is the only handler that also receives the client's IP address, which is
                ' stored in the log entry it builds.
                Return LogMessage(clientIPAddress, params)

            Case "CHANGEDCONTACTIDS"
                Return GetChangedContactIds(params)

            Case "CHANGEDAPPOINTMENTIDS"
                Return GetChangedAppointmentIds(params)

            Case "DELETEDAPPOINTMENTIDS"
                Return GetDeletedAppointmentIds(params)

            Case "SYNCSTATEFORCALENDAR"
                Return GetSyncStateForCalendar(params)

            Case "GETAPPOINTMENT"
                Return GetAppointmentData(params)

            Case Else
                Return New FunctionProcessResponse(RESULT_ERR, FUNCTION_NOT_FOUND)
        End Select

    End Function
#End Region

#Region "Custom Client methods"
    ''' <summary>
    ''' Reads EXCHANGE_ID and PCC_ID from the parameters and passes them to the connector. The
    ''' response has an empty value on success, or the exception message as RESULT_ERR.
    ''' </summary>
    Private Function AddGaltaFenIdForAppointment(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim paramsNum As Integer
        Dim appointId As String = ""
        Dim calendarName As String = ""
        Dim pcc_id As String = ""
        Dim paramName As String
        Dim appError As Exception
        Dim ctr As Integer

        Dim sbuilder As New System.Text.StringBuilder()

        If prvConnector Is Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, "NOT_CONNECTED_TO_MAILBOX")
        End If
        ' Each parameter name is trimmed and uppercased before matching. If a name appears twice,
        ' the later value overwrites the earlier one; the other handlers parse the same way.
        paramsNum = whatParams.Length
        For ctr = 0 To paramsNum - 1
            paramName = whatParams(ctr).GetName.Trim.ToUpper
            Select Case paramName
                Case "CALENDAR_NAME"
                    calendarName = whatParams(ctr).GetValue.Trim
                Case "EXCHANGE_ID"
                    appointId = whatParams(ctr).GetValue.Trim
                Case "PCC_ID"
                    pcc_id = whatParams(ctr).GetValue.Trim
            End Select
        Next
        ' Both values are required. Either one missing gives the same "Missing appointment id."
        ' message, and the connector is not called.
        If appointId.Length = 0 OrElse pcc_id.Length = 0 Then Return New FunctionProcessResponse(RESULT_ERR, "Missing appointment id.")
        Try
            prvConnector.AddGaltaFenIdToAppointment(appointId, pcc_id)
        Catch ex As Exception
            appError = ex
        End Try
        ' On success the value is empty, with no RESULTPARAM elements, so a client can only check
        ' the result code.
        If appError Is Nothing Then
            Return New FunctionProcessResponse(RESULT_OK, "")
        Else
            Return New FunctionProcessResponse(RESULT_ERR, appError.Message)
        End If
    End Function

    ''' <summary>
    ''' Looks up one appointment and returns its fields as RESULTPARAM elements. APPOINTMENT_FOUND
    ''' says whether it exists, and each other field is sent only when it can be read and is not
    ''' blank.
    ''' </summary>
    Private Function GetAppointmentData(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim paramsNum As Integer
        Dim result As Appointment
        Dim paramName As String
        Dim appointIDstr As String = ""
        Dim pcc_caddie_idStr As String = ""
        Dim pcc_caddie_id As String
        Dim calendarNameStr As String = ""
        Dim ctr As Integer
        Dim sbuilder As New System.Text.StringBuilder()
        Dim propsFolder As Folder
        Dim categoryName As String


        If prvConnector Is Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, "NOT_CONNECTED_TO_MAILBOX")
        End If
        paramsNum = whatParams.Length
        For ctr = 0 To paramsNum - 1
            paramName = whatParams(ctr).GetName.Trim.ToUpper
            Select Case paramName
                Case "CALENDAR_NAME"
                    calendarNameStr = whatParams(ctr).GetValue.Trim
                Case "APPOINTMENTID"
                    appointIDstr = whatParams(ctr).GetValue.Trim
                Case "PC_CADDIE_ID_IN"
                    pcc_caddie_idStr = whatParams(ctr).GetValue.Trim
            End Select

        Next
        ' Together with the next check, a lookup needs either APPOINTMENTID on its own, or
        ' CALENDAR_NAME with PC_CADDIE_ID_IN. For example, calendar "Main" with pcc id "17" and no
        ' appointment id passes both checks.
        If calendarNameStr.Length = 0 AndAlso appointIDstr.Length = 0 Then
            Return New FunctionProcessResponse(RESULT_ERR, "Calendar name is missing.")
        End If
        If appointIDstr.Length = 0 AndAlso pcc_caddie_idStr.Length = 0 Then
            Return New FunctionProcessResponse(RESULT_ERR, "Appointment's id is missing.")
        End If

        ' All three values go to the connector, including empty ones, and the connector decides
        ' which of them to use for the lookup.
        result = prvConnector.GetAppointment(calendarNameStr, appointIDstr, pcc_caddie_idStr)

        If result Is Nothing Then
            ' A missing appointment is a successful call, not an error. The client reads
            ' APPOINTMENT_FOUND = FALSE and gets no other fields.
            Return New FunctionProcessResponse(RESULT_OK, "<RESULTPARAM><NAME>APPOINTMENT_FOUND</NAME><VALUE>FALSE</VALUE></RESULTPARAM>")
        End If
        ' Only the first category is reported. When there are none, the empty string makes
        ' AddProperty leave CATEGORY out of the response.
        If result.Categories.Count > 0 Then
            categoryName = result.Categories.Item(0)
        Else
            categoryName = ""
        End If

        AddProperty(sbuilder, "APPOINTMENT_FOUND", "TRUE")
        ' Each field has its own Try, so a property that throws when read only drops that one
        ' element and the rest of the response is still built.
        Try
            AddProperty(sbuilder, "APPOINTMENTID", result.Id.UniqueId)
        Catch ex As Exception

        End Try
        ' The parent folder is fetched separately to report its display name. A Nothing folder
        ' gives an empty FOLDER value, which AddProperty leaves out.
        propsFolder = prvConnector.GetFolderWithId(result.ParentFolderId)
        If propsFolder Is Nothing Then
            Try
                AddProperty(sbuilder, "FOLDER", "")
            Catch ex As Exception

            End Try
        Else
            Try
                AddProperty(sbuilder, "FOLDER", propsFolder.DisplayName)
            Catch ex As Exception

            End Try
        End If
        Try
            AddProperty(sbuilder, "SUBJECT", result.Subject)
        Catch ex As Exception

        End Try
        Try
            ' Trim on a Nothing Body or Text throws here, and the surrounding Try turns that into
            ' a missing BODY element.
            AddProperty(sbuilder, "BODY", result.Body.Text.Trim)
        Catch ex As Exception

        End Try
        Try
            ' The element name is sent exactly as spelled here, so a client reading the location
            ' must match this spelling.
            AddProperty(sbuilder, "LOCALTION", result.Location.Trim)
        Catch ex As Exception

        End Try
        Try
            ' The start is formatted as yyyyMMdd:HHmmss, for example 15 March 2024 at 09:30
            ' becomes 20240315:093000. GetContacts accepts the same shape in AFTER_DATE.
            AddProperty(sbuilder, "START_DATE", result.Start.ToString("yyyyMMdd:HHmmss"))
        Catch ex As Exception

        End Try
        Try
            ' The duration is sent as total minutes as a Double, so one and a half hours is sent
            ' as 90.
            AddProperty(sbuilder, "DURATION", result.Duration.TotalMinutes.ToString)
        Catch ex As Exception

        End Try
        Try
            AddProperty(sbuilder, "CATEGORY", categoryName)
        Catch ex As Exception

        End Try
        Try
            ' The free/busy, importance and sensitivity enums are sent as their integer values.
            ' SaveAppointment and AddAppointment read them back in the same integer form.
            AddProperty(sbuilder, "FREE_BUSY", CInt(result.LegacyFreeBusyStatus).ToString)
        Catch ex As Exception

        End Try
        Try
            AddProperty(sbuilder, "IMPORTANCE", CInt(result.Importance).ToString)
        Catch ex As Exception

        End Try
        Try
            AddProperty(sbuilder, "SENSITIVITY", CInt(result.Sensitivity).ToString)
        Catch ex As Exception

        End Try
        Try
            AddProperty(sbuilder, "REMINDER_DUE_BY", CInt(result.ReminderMinutesBeforeStart).ToString)
        Catch ex As Exception

        End Try
        ' The pcc id is read from the item's extended property. It is added only when that
        ' property is found with a non-blank value.
        pcc_caddie_id = Me.GetPC_CADDIE_IdFromItem(result)
        If pcc_caddie_id.Length > 0 Then AddProperty(sbuilder, "PC_CADDIE_ID", pcc_caddie_id)

        Return New FunctionProcessResponse(RESULT_OK, sbuilder.ToString)

    End Function

    ''' <summary>
    ''' Returns the appointments reported by the connector since a previous sync state. Each
    ''' appointment is packed into one APPID_n element, preceded by the new SYNC_STATE.
    ''' </summary>
    Private Function GetNewAppointmentsFromCalendar(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim paramsNum As Integer
        Dim results As List(Of Appointment)
        Dim paramName As String
        Dim error1 As Exception
        Dim syncState As String
        Dim categoryStr As String
        Dim allDayStr As String = ""
        Dim calendarNameStr As String = ""
        Dim lastSyncState As String = ""
        Dim onlyReadStr As String = ""
        Dim onlyRead As Boolean
        Dim ctr As Integer
        Dim sbuilder As New System.Text.StringBuilder()

        If prvConnector Is Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, "NOT_CONNECTED_TO_MAILBOX")
        End If
        paramsNum = whatParams.Length
        For ctr = 0 To paramsNum - 1
            paramName = whatParams(ctr).GetName.Trim.ToUpper
            Select Case paramName
                Case "CALENDAR_NAME"
                    calendarNameStr = whatParams(ctr).GetValue.Trim
                Case "SYNC_STATE"
                    lastSyncState = whatParams(ctr).GetValue.Trim
                Case "READ_ONLY"
                    onlyReadStr = whatParams(ctr).GetValue.Trim
            End Select

        Next
        ' READ_ONLY is uppercased before the comparison, so "true" and "True" both count. Any
        ' other value, including an absent one, means False.
        If onlyReadStr.ToUpper.CompareTo("TRUE") = 0 Then
            onlyRead = True
        Else
            onlyRead = False
        End If

        Try
            ' The sync state read from SYNC_STATE goes in as lastSyncState, and whatever is left
            ' in syncState after the call is reported back. A client can therefore chain calls by
            ' sending each response's SYNC_STATE in the next request.
            results = prvConnector.GetNewAddedAppointments(lastSyncState, calendarNameStr, onlyRead, syncState)
        Catch ex As Exception
            error1 = ex
        End Try
        If error1 Is Nothing Then
            ' SYNC_STATE comes before the APPID entries. If it is Nothing or blank, AddProperty
            ' leaves it out.
            Me.AddProperty(sbuilder, "SYNC_STATE", syncState)
            paramsNum = results.Count
            For ctr = 0 To paramsNum - 1
                ' An appointment without categories is reported with the category "Green". The
                ' older GetAppointmentsFromCalendar uses "Green Category" in the same position
                ' instead.
                If results(ctr).Categories.Count > 0 Then
                    categoryStr = results(ctr).Categories.Item(0).Trim
                Else
                    categoryStr = "Green"
                End If
                If results(ctr).IsAllDayEvent Then
                    allDayStr = "TRUE"
                Else
                    allDayStr = "FALSE"
                End If
                ' Each record holds twelve fields joined by "@#": unique id, start as
                ' yyyyMMdd:HHmmss, duration in minutes, subject, body text, location, category,
                ' TRUE or FALSE for all-day, then importance, sensitivity and free/busy as
                ' integers, and reminder minutes. The whole record is escaped once by AddProperty.
                Me.AddProperty(sbuilder, "APPID_" & ctr.ToString, results(ctr).Id.UniqueId & "@#" &
                               results(ctr).Start.ToString("yyyyMMdd:HHmmss") & "@#" &
                                results(ctr).Duration.TotalMinutes.ToString & "@#" &
                                results(ctr).Subject & "@#" &
                                results(ctr).Body.Text & "@#" &
                                results(ctr).Location & "@#" &
                                categoryStr & "@#" &
                                allDayStr & "@#" &
                                CInt(results(ctr).Importance).ToString & "@#" &
                                CInt(results(ctr).Sensitivity).ToString & "@#" &
                                CInt(results(ctr).LegacyFreeBusyStatus).ToString & "@#" &
                                results(ctr).ReminderMinutesBeforeStart.ToString)
            Next
            Return New FunctionProcessResponse(RESULT_OK, sbuilder.ToString)
        Else
            Return New FunctionProcessResponse(RESULT_ERR, error1.Message)
        End If
    End Function


    ''' <summary>
    ''' Reads only CALENDAR_NAME, asks the connector for that calendar's appointments and sends them
    ''' as APPID_n records in the same twelve-field "@#" layout. It sends no SYNC_STATE.
    ''' </summary>
    Private Function GetAppointmentsFromCalendar(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim paramsNum As Integer
        Dim results() As Appointment
        Dim paramName As String
        Dim error1 As Exception
        Dim categoryStr As String
        Dim allDayStr As String = ""
        Dim calendarNameStr As String
        Dim ctr As Integer
        Dim sbuilder As New System.Text.StringBuilder()

        If prvConnector Is Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, "NOT_CONNECTED_TO_MAILBOX")
        End If
        paramsNum = whatParams.Length
        For ctr = 0 To paramsNum - 1
            paramName = whatParams(ctr).GetName.Trim.ToUpper
            Select Case paramName
                Case "CALENDAR_NAME"
                    calendarNameStr = whatParams(ctr).GetValue.Trim
            End Select

        Next

        Try
            results = prvConnector.GetNewAppointments(calendarNameStr)
        Catch ex As Exception
            error1 = ex
        End Try
        If error1 Is Nothing Then
            paramsNum = results.Length
            For ctr = 0 To paramsNum - 1
                ' The default category and the all-day text below differ from
                ' GetNewAppointmentsFromCalendar ("Green Category" and True/False rather than
                ' "Green" and TRUE/FALSE). A client that parses both responses must accept both
                ' forms.
                If results(ctr).Categories.Count = 0 Then
                    categoryStr = "Green Category"
                Else
                    categoryStr = results(ctr).Categories.Item(0).Trim
                End If
                If results(ctr).IsAllDayEvent Then
                    allDayStr = "True"
                Else
                    allDayStr = "False"
                End If
                Me.AddProperty(sbuilder, "APPID_" & ctr.ToString, results(ctr).Id.UniqueId & "@#" &
                               results(ctr).Start.ToString("yyyyMMdd:HHmmss") & "@#" &
                                results(ctr).Duration.TotalMinutes.ToString & "@#" &
                                results(ctr).Subject & "@#" &
                                results(ctr).Body.Text & "@#" &
                                results(ctr).Location & "@#" &
                                categoryStr & "@#" &
                                allDayStr & "@#" &
                                CInt(results(ctr).Importance).ToString & "@#" &
                                CInt(results(ctr).Sensitivity).ToString & "@#" &
                                CInt(results(ctr).LegacyFreeBusyStatus).ToString & "@#" &
                                results(ctr).ReminderMinutesBeforeStart.ToString)
            Next
            Return New FunctionProcessResponse(RESULT_OK, sbuilder.ToString)
        Else
            Return New FunctionProcessResponse(RESULT_ERR, error1.Message)
        End If
    End Function
    ''' <summary>
    ''' Moves an existing appointment to a new start and end. The new times come from a yyyyMMdd
    ''' date, a start time in minutes after midnight and a duration in minutes.
    ''' </summary>
    Private Function OverwriteAppointmentDateTime(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim paramsNum As Integer
        Dim result As Boolean
        Dim paramName As String
        Dim error1 As Exception
        Dim appointIdStr As String = ""
        Dim ctr As Integer
        Dim datePartStr As String = ""
        Dim appointDateStr As String = ""
        Dim appointTimeStr As String = ""
        Dim appointDurationStr As String = ""
        Dim durationInMinutes As Integer
        Dim startYear As Integer
        Dim startMonth As Integer
        Dim startDay As Integer
        Dim startHour As Integer
        Dim startMinutes As Integer
        Dim startDate As DateTime
        Dim endDate As DateTime
        If prvConnector Is Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, "NOT_CONNECTED_TO_MAILBOX")
        End If
        paramsNum = whatParams.Length
        For ctr = 0 To paramsNum - 1
            paramName = whatParams(ctr).GetName.Trim().ToUpper()
            Select Case paramName
                Case "APPOINTMENTID"
                    appointIdStr = whatParams(ctr).GetValue.Trim
                Case "START_DATE"
                    appointDateStr = whatParams(ctr).GetValue.Trim
                Case "START_TIME"
                    appointTimeStr = whatParams(ctr).GetValue.Trim
                Case "DURATION"
                    appointDurationStr = whatParams(ctr).GetValue.Trim
            End Select
        Next
        ' All four parameters are required. A missing one gives MISSING_APPOINTMENT_PARAMS before
        ' any numeric check is done.
        If appointIdStr.Length = 0 OrElse appointDateStr.Length = 0 OrElse
            appointTimeStr.Length = 0 OrElse appointDurationStr.Length = 0 Then
            Return New FunctionProcessResponse(RESULT_ERR, "MISSING_APPOINTMENT_PARAMS")
        End If
        ' The date, the time and the duration must all be numeric. Otherwise, like a date that is
        ' not eight characters long, the request fails as INVALID_APPOINTMENT_PARAMS.
        If IsNumeric(appointDateStr) AndAlso IsNumeric(appointTimeStr) AndAlso IsNumeric(appointDurationStr) Then
            If appointDateStr.Length <> 8 Then
                Return New FunctionProcessResponse(RESULT_ERR, "INVALID_APPOINTMENT_PARAMS")
            Else
                ' The eight-character date is cut into fixed positions, so 20240315 gives year
                ' 2024, month 3 and day 15.
                datePartStr = appointDateStr.Substring(0, 4)
                startYear = CInt(datePartStr)
                datePartStr = appointDateStr.Substring(4, 2)
                startMonth = CInt(datePartStr)
                datePartStr = appointDateStr.Substring(6, 2)
                startDay = CInt(datePartStr)
                ' START_TIME counts minutes after midnight. 570 gives hour 570 \ 60 = 9 and
                ' minutes 570 Mod 60 = 30.
                startHour = CInt(appointTimeStr) \ 60
                startMinutes = CInt(appointTimeStr) Mod 60
                Try
                    ' An impossible month, day or hour makes this constructor throw, which gives
                    ' a -1 response with its message.
                    startDate = New DateTime(startYear, startMonth, startDay, startHour, startMinutes, 0)
                    durationInMinutes = CInt(appointDurationStr)
                    ' With DURATION 90, a 09:30 start ends at 11:00 on the same day. AddMinutes
                    ' carries a late start into the next day instead of failing.
                    endDate = startDate.AddMinutes(durationInMinutes)
                    result = prvConnector.OverwriteAppointmentDateTime(appointIdStr, startDate, endDate)
                Catch ex As Exception
                    error1 = ex
                End Try

                If error1 Is Nothing Then
                    ' Both outcomes are RESULT_OK. CHANGED reports the Boolean the connector
                    ' returned, and only an exception produces RESULT_ERR.
                    If result = True Then
                        Return New FunctionProcessResponse(RESULT_OK, "<RESULTPARAM><NAME>CHANGED</NAME><VALUE>TRUE</VALUE></RESULTPARAM>")
                    Else
                        Return New FunctionProcessResponse(RESULT_OK, "<RESULTPARAM><NAME>CHANGED</NAME><VALUE>FALSE</VALUE></RESULTPARAM>")
                    End If
                Else
                    Return New FunctionProcessResponse(RESULT_ERR, error1.Message)
                End If
            End If
        Else
            Return New FunctionProcessResponse(RESULT_ERR, "INVALID_APPOINTMENT_PARAMS")
        End If
    End Function


    ''' <summary>
    ''' Builds a client log entry from the parameters and the caller's IP address and queues it with
    ''' the log handler. This works with or without a mailbox connection.
    ''' </summary>
    Private Function LogMessage(ByVal whatClientIP As String, ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim clientIP As String = whatClientIP.Trim
        Dim uniqueId As String = ""
        Dim logType As String = ""
        Dim logMsg As String = ""
        Dim logDate As String = ""
        Dim logTime As String = ""
        Dim paramName As String
        Dim error1 As Exception
        Dim logMsgObj As ClientLogMessageInfo
        For Each param As FunctionParameter In whatParams
            paramName = param.GetName.Trim.ToUpper
            Select Case paramName
                Case "APP_ID"
                    uniqueId = param.GetValue.Trim
                Case "LOG_DATE"
                    logDate = param.GetValue.Trim
                Case "LOG_TIME"
                    logTime = param.GetValue.Trim
                Case "LOG_TYPE"
                    logType = param.GetValue.Trim
                Case "LOG_MSG"
                    logMsg = param.GetValue.Trim
            End Select
        Next
        ' APP_ID, LOG_DATE, LOG_TIME and LOG_MSG must all be non-blank. LOG_TYPE is optional and
        ' is passed as "" when absent.
        If uniqueId.Length = 0 OrElse logDate.Length = 0 Then
            Return New FunctionProcessResponse(RESULT_ERR, "MISSING_PARAMETERS")
        ElseIf logTime.Length = 0 OrElse logMsg.Length = 0 Then
            Return New FunctionProcessResponse(RESULT_ERR, "MISSING_PARAMETERS")
        Else
            ' Any exception from the ClientLogMessageInfo constructor is returned as RESULT_ERR
            ' with its message, and nothing is queued.
            Try
                logMsgObj = New ClientLogMessageInfo(logDate, logTime, clientIP, uniqueId, logType, logMsg)
            Catch ex As Exception
                error1 = ex
            End Try
            If error1 Is Nothing Then
                ' The entry goes to the shared instance returned by LogsHandlerEngine.GetInstance.
                ' LOG_SENT = OK is reported as soon as AddLogMessage returns.
                LogsHandlerEngine.GetInstance.AddLogMessage(logMsgObj)
                Return New FunctionProcessResponse(RESULT_OK, "<RESULTPARAM><NAME>LOG_SENT</NAME><VALUE>OK</VALUE></RESULTPARAM>")
            Else
                Return New FunctionProcessResponse(RESULT_ERR, error1.Message)
            End If
        End If

    End Function


    ''' <summary>
    ''' Updates an existing appointment with only the fields the client sent. APPOINTMENTID and
    ''' PC_CADDIE_ID_IN identify the appointment, and each field travels to the connector as a
    ''' has-flag plus a value.
    ''' </summary>
    Private Function SaveAppointment(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim appointID As String = ""
        Dim pccId As String = ""
        Dim pccId_in As String = ""
        Dim subject As String = ""
        Dim body As String = ""
        Dim location As String = ""
        Dim strDate As String = ""
        Dim duration As String = ""
        Dim durationMins As Nullable(Of Integer)
        Dim intDate As Integer
        Dim strTime As String = ""
        Dim periodStartingMins As Nullable(Of Integer)
        Dim attendees As String = ""
        Dim courtId As String = ""
        Dim repDueBy As Integer
        Dim importance As String = ""
        Dim importanceValue As Integer
        Dim strRepDueBy As String = ""
        Dim sensitivity As String = ""
        Dim sensitivityValue As Integer
        Dim freeBusy As String = ""
        Dim freeBusyValue As Integer
        Dim reminderMins As Integer
        Dim startDate As Nullable(Of DateTime)
        Dim repDueByStr As String
        Dim paramName As String
        Dim error2 As Exception


        Dim hasPccId As Boolean = False
        Dim hasSubject As Boolean = False
        Dim hasBody As Boolean = False
        Dim hasLocation As Boolean = False
        Dim hasStartDate As Boolean = False
        Dim hasDuration As Boolean = False
        Dim hasStartTime As Boolean = False
        Dim hasAttendees As Boolean = False
        Dim hasCourtId As Boolean = False
        Dim hasFreeBusy As Boolean = False
        Dim hasRepDueBy As Boolean = False
        Dim hasRepDueByMinutes As Boolean = False
        Dim hasImportance As Boolean = False
        Dim hasSensitivity As Boolean = False
        Dim ctr As Integer

        If prvConnector Is Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, "NOT_CONNECTED_TO_MAILBOX")
        End If

        ' Each has-flag records only whether its parameter appeared. An empty SUBJECT still sets
        ' hasSubject with "", while an absent SUBJECT leaves it False, and the connector receives
        ' both flag and value.
        For ctr = 0 To whatParams.Length - 1
            paramName = whatParams(ctr).GetName.Trim.ToUpper
            Select Case paramName
                Case "APPOINTMENTID"
                    appointID = whatParams(ctr).GetValue.Trim

                Case "PC_CADDIE_ID_IN"
                    pccId_in = whatParams(ctr).GetValue.Trim

                Case "PC_CADDIE_ID"
                    pccId = whatParams(ctr).GetValue.Trim
                    hasPccId = True

                Case "SUBJECT"
                    subject = whatParams(ctr).GetValue.Trim
                    hasSubject = True

                Case "BODY"
                    body = whatParams(ctr).GetValue.Trim
                    hasBody = True

                Case "LOCATION"
                    location = whatParams(ctr).GetValue.Trim
                    hasLocation = True

                Case "START_DATE"
                    strDate = whatParams(ctr).GetValue.Trim
                    hasStartDate = True

                Case "START_TIME"
                    strTime = whatParams(ctr).GetValue.Trim
                    hasStartTime = True

                Case "DURATION"
                    duration = whatParams(ctr).GetValue.Trim
                    hasDuration = True

                Case "ATTENDEES"
                    attendees = whatParams(ctr).GetValue.Trim
                    hasAttendees = True

                Case "COURT_ID"
                    courtId = whatParams(ctr).GetValue.Trim
                    hasCourtId = True

                Case "FREE_BUSY"
                    freeBusy = whatParams(ctr).GetValue.Trim
                    hasFreeBusy = True

                Case "IMPORTANCE"
                    importance = whatParams(ctr).GetValue.Trim
                    hasImportance = True

                Case "SENSITIVITY"
                    sensitivity = whatParams(ctr).GetValue.Trim
                    hasSensitivity = True

                Case "REMINDER_DUE_BY"
                    strRepDueBy = whatParams(ctr).GetValue.Trim
                    hasRepDueBy = True

                Case "REMINDER_MINUTES"
                    If whatParams(ctr).GetValue.Trim.Length > 0 AndAlso IsNumeric(whatParams(ctr).GetValue) Then
                        hasRepDueByMinutes = True
                        reminderMins = CInt(whatParams(ctr).GetValue.Trim)
                    End If

            End Select
        Next
        ' A START_DATE that is sent but is not eight numeric characters fails as
        ' MISSING_APPOINTMENT_DATE. If START_DATE is absent, startDate stays Nothing and
        ' hasStartDate stays False.
        If hasStartDate = True Then
            If strDate.Length <> 8 OrElse Not IsNumeric(strDate) Then
                Return New FunctionProcessResponse(RESULT_ERR, "MISSING_APPOINTMENT_DATE")
            Else
                intDate = CInt(strDate)
                ' The bounds are exclusive, so 20140101 and 20501231 themselves are rejected as
                ' INVALID_APPOINTMENT_DATE, while 20140102 is accepted.
                If intDate > 20140101 AndAlso intDate < 20501231 Then
                    Try
                        ' GetDateFromNumber throws for a day that does not exist, such as 20240230
                        ' or month 13. The Catch turns that into INVALID_APPOINTMENT_DATE.
                        startDate = GetDateFromNumber(intDate)
                    Catch ex As Exception
                        Return New FunctionProcessResponse(RESULT_ERR, "INVALID_APPOINTMENT_DATE")
                    End Try
                Else
                    Return New FunctionProcessResponse(RESULT_ERR, "INVALID_APPOINTMENT_DATE")
                End If
            End If
        End If
        If hasStartTime = True Then
            If strTime.Length = 0 OrElse Not IsNumeric(strTime) Then
                Return New FunctionProcessResponse(RESULT_ERR, "INVALID_APPOINTMENT_TIME")
            Else
                ' The start time stays as minutes after midnight and is passed separately from the
                ' date. AddAppointment, by contrast, combines the two into one DateTime.
                periodStartingMins = CInt(strTime)
            End If
        End If
        ' A DURATION that is sent but empty or non-numeric fails the whole save. An absent
        ' DURATION leaves durationMins as Nothing and hasDuration False.
        If hasDuration = True Then
            If duration.Length = 0 OrElse Not IsNumeric(duration) Then
                Return New FunctionProcessResponse(RESULT_ERR, "INVALID_APPOINTMENT_DURATION")
            End If
            durationMins = CInt(duration)
        End If
        ' The has-flags for FREE_BUSY, IMPORTANCE and SENSITIVITY stay True whenever the parameter
        ' appeared, but the Integer is set only for numeric text. FREE_BUSY=abc therefore reaches
        ' the connector as hasFreeBusy True with the value 0.
        If hasFreeBusy = True AndAlso freeBusy.Length > 0 AndAlso IsNumeric(freeBusy) Then
            freeBusyValue = CInt(freeBusy)
        End If
        If hasImportance = True AndAlso importance.Length > 0 AndAlso IsNumeric(importance) Then
            importanceValue = CInt(importance)
        End If
        If hasSensitivity = True AndAlso sensitivity.Length > 0 AndAlso IsNumeric(sensitivity) Then
            sensitivityValue = CInt(sensitivity)
        End If


        ' A numeric reminder is made non-negative, so -15 becomes 15. A blank or non-numeric value
        ' clears hasRepDueBy, so it is treated as not sent.
        If hasRepDueBy = True Then
            repDueByStr = strRepDueBy.Trim
            If repDueByStr.Length > 0 AndAlso IsNumeric(repDueByStr) Then
                repDueBy = CInt(repDueByStr)
                If repDueBy < 0 Then
                    repDueBy = -repDueBy
                End If
            Else
                hasRepDueBy = False
            End If
        End If

        Try
            ' Only the has-flags and values are passed on; the connector decides what to write.
            ' Any exception it throws becomes RESULT_ERR with its message.
            prvConnector.SaveAppointment(appointID, pccId_in, hasPccId, pccId, hasStartDate, startDate, hasStartTime, periodStartingMins,
                                hasDuration, durationMins, hasSubject, subject, hasBody, body, hasLocation, location,
                                hasAttendees, attendees, hasFreeBusy, freeBusyValue, hasImportance, importanceValue, hasSensitivity,
                                sensitivityValue, hasRepDueBy, repDueBy)
        Catch ex As Exception
            error2 = ex
        End Try
        If error2 Is Nothing Then
            Return New FunctionProcessResponse(RESULT_OK, "<RESULTPARAM><NAME>SAVED</NAME><VALUE>TRUE</VALUE></RESULTPARAM>")
        Else
            Return New FunctionProcessResponse(RESULT_ERR, error2.Message)
        End If

    End Function

    ''' <summary>
    ''' Creates a new appointment. PC_CADDIE_ID, LOCATION, START_DATE, START_TIME and DURATION are
    ''' required, and the new appointment's id is returned as AppointmentId.
    ''' </summary>
    Private Function AddAppointment(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim pccID As String = ""
        Dim appointId As String
        Dim subject As String = ""
        Dim body As String = ""
        Dim location As String = ""
        Dim calendarName As String = ""
        Dim startDateStr As String = ""
        Dim startTimeStr As String = ""
        Dim durationStr As String = ""
        Dim attendees As String = ""
        Dim courtId As String = ""
        Dim freeBusyStr As String = ""
        Dim freeBusy As Integer
        Dim strRepDueBy As String = ""
        Dim sensitivityStr As String = ""
        Dim sensitivity As Integer
        Dim reminderMins As Integer
        Dim category As String = ""
        Dim importanceStr As String = ""
        Dim importance As Integer
        Dim repDueByStr As String
        Dim repDueBy As Integer
        Dim minutesAfterMidnight As Integer
        Dim startDate As Date
        Dim endDate As Date

        Dim hasPccId As Boolean = False
        Dim hasCalendar As Boolean = False
        Dim hasCategory As Boolean = False
        Dim hasSubject As Boolean = False
        Dim hasBody As Boolean = False
        Dim hasLocation As Boolean = False
        Dim hasStartDate As Boolean = False
        Dim hasStartTime As Boolean = False
        Dim hasDuration As Boolean = False
        Dim hasAttendees As Boolean = False
        Dim hasCourtId As Boolean = False
        Dim hasFreeBusy As Boolean = False
        Dim hasRepDueBy As Boolean = False
        Dim hasRepDueByMinutes As Boolean = False
        Dim hasImportance As Boolean = False
        Dim hasSensitivity As Boolean = False
        Dim appError As Exception
        Dim paramName As String
        Dim validDate As Date
        Dim ctr As Integer


        If prvConnector Is Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, "NOT_CONNECTED_TO_MAILBOX")
        End If
        For ctr = 0 To whatParams.Length - 1
            paramName = whatParams(ctr).GetName.Trim.ToUpper
            Select Case paramName
                Case "PC_CADDIE_ID"
                    hasPccId = True
                    pccID = whatParams(ctr).GetValue.Trim
                Case "CALENDAR"
                    hasCalendar = True
                    calendarName = whatParams(ctr).GetValue.Trim

                Case "CATEGORY"
                    hasCategory = True
                    category = whatParams(ctr).GetValue.Trim

                Case "SUBJECT"
                    hasSubject = True
                    subject = whatParams(ctr).GetValue.Trim

                Case "BODY"
                    hasBody = True
                    body = whatParams(ctr).GetValue.Trim

                Case "LOCATION"
                    hasLocation = True
                    location = whatParams(ctr).GetValue.Trim

                Case "START_DATE"
                    hasStartDate = True
                    startDateStr = whatParams(ctr).GetValue.Trim

                Case "START_TIME"
                    hasStartTime = True
                    startTimeStr = whatParams(ctr).GetValue.Trim

                Case "DURATION"
                    hasDuration = True
                    durationStr = whatParams(ctr).GetValue.Trim

                Case "ATTENDEES"
                    hasAttendees = True
                    attendees = whatParams(ctr).GetValue.Trim

                Case "COURT_ID"
                    hasCourtId = True
                    courtId = whatParams(ctr).GetValue.Trim

                Case "FREE_BUSY"
                    hasFreeBusy = True
                    freeBusyStr = whatParams(ctr).GetValue.Trim

                Case "IMPORTANCE"
                    hasImportance = True
                    importanceStr = whatParams(ctr).GetValue.Trim

                Case "SENSITIVITY"
                    hasSensitivity = True
                    sensitivityStr = whatParams(ctr).GetValue.Trim

                Case "REMINDER_DUE_BY"
                    hasRepDueBy = True
                    strRepDueBy = whatParams(ctr).GetValue.Trim

                Case "REMINDER_MINUTES"
                    If whatParams(ctr).GetValue.Trim.Length > 0 AndAlso IsNumeric(whatParams(ctr).GetValue) Then
                        hasRepDueByMinutes = True
                        reminderMins = CInt(whatParams(ctr).GetValue.Trim)
                    End If

            End Select
        Next
        ' The pcc id and the location are checked first, so a request missing both reports only
        ' MISSING_APPOINTMENT_PCC_ID.
        If pccID.Length = 0 Then
            Return New FunctionProcessResponse(RESULT_ERR, "MISSING_APPOINTMENT_PCC_ID")
        End If
        If location.Length = 0 Then
            Return New FunctionProcessResponse(RESULT_ERR, "MISSING_LOCATION")
        End If
        ' Every problem with date, time or duration, whether missing, empty or non-numeric, is
        ' reported with the single code MISSING_APPOINTMENT_DATE.
        If Not hasStartDate OrElse Not hasStartTime OrElse Not hasDuration OrElse
            startDateStr.Length <> 8 OrElse (Not IsNumeric(startDateStr)) OrElse
            startTimeStr.Length = 0 OrElse (Not IsNumeric(startTimeStr)) OrElse
            durationStr.Length = 0 OrElse (Not IsNumeric(durationStr)) Then
            Return New FunctionProcessResponse(RESULT_ERR, "MISSING_APPOINTMENT_DATE")
        End If
        'Check if the date is OK
        Dim appointmentDate As Integer = CInt(startDateStr)
        ' This uses the same exclusive 20140101..20501231 range as SaveAppointment. An
        ' out-of-range date, or one GetDateFromNumber cannot build, gives
        ' INVALID_APPOINTMENT_DATE.
        If appointmentDate > 20140101 AndAlso appointmentDate < 20501231 Then
            Try
                validDate = GetDateFromNumber(appointmentDate)

            Catch ex As Exception
                Return New FunctionProcessResponse(RESULT_ERR, "INVALID_APPOINTMENT_DATE")
            End Try

        Else
            Return New FunctionProcessResponse(RESULT_ERR, "INVALID_APPOINTMENT_DATE")
        End If
        minutesAfterMidnight = CInt(startTimeStr)
        ' The date is rebuilt at midnight before the start minutes are added. START_DATE 20240315
        ' with START_TIME 570 and DURATION 90 gives 09:30 to 11:00, while START_TIME 1500 moves
        ' the start to 01:00 on 16 March.
        Dim datePart As New Date(validDate.Year, validDate.Month, validDate.Day, 0, 0, 0)
        startDate = datePart.AddMinutes(minutesAfterMidnight)
        Dim durationInMinutes As Integer = CInt(durationStr)
        endDate = startDate.AddMinutes(durationInMinutes)

        ' Absent or non-numeric free/busy, importance and sensitivity values reach the connector
        ' as 0. Of the has-flags, only hasRepDueBy is passed on.
        If hasFreeBusy = True AndAlso freeBusyStr.Length > 0 AndAlso IsNumeric(freeBusyStr) Then
            freeBusy = CInt(freeBusyStr)
        End If
        If hasImportance = True AndAlso importanceStr.Length > 0 AndAlso IsNumeric(importanceStr) Then
            importance = CInt(importanceStr)
        End If
        If hasSensitivity = True AndAlso sensitivityStr.Length > 0 AndAlso IsNumeric(sensitivityStr) Then
            sensitivity = CInt(sensitivityStr)
        End If
        ' This follows the same reminder rule as SaveAppointment: the absolute value of a numeric
        ' text, otherwise hasRepDueBy becomes False.
        If hasRepDueBy = True Then
            repDueByStr = strRepDueBy.Trim
            If repDueByStr.Length > 0 AndAlso IsNumeric(repDueByStr) Then
                hasRepDueBy = True
                repDueBy = CInt(repDueByStr)
                If repDueBy < 0 Then
                    repDueBy = -repDueBy
                End If
            Else
                hasRepDueBy = False
            End If
        End If
        Try
            ' Absent text fields such as calendarName, category, subject, body and attendees are
            ' passed as "", not Nothing.
            appointId = prvConnector.AddAppointment(pccID, startDate, endDate, calendarName, category,
                                                   subject, body, location, attendees,
                                                   freeBusy, importance, sensitivity, hasRepDueBy,
                                                   repDueBy)
        Catch ex As Exception
            appError = ex
        End Try
        If appError Is Nothing Then
            ' This element is built by hand rather than through AddProperty, so its name keeps the
            ' mixed case AppointmentId and the id is inserted as returned.
            Return New FunctionProcessResponse(RESULT_OK, "<RESULTPARAM><NAME>AppointmentId</NAME><VALUE>" & appointId & "</VALUE></RESULTPARAM>")
        Else
            Return New FunctionProcessResponse(RESULT_ERR, appError.Message)
        End If
    End Function


    ''' <summary>
    ''' Updates an existing contact with only the fields the client sent, using has-flags in the
    ''' same way as SaveAppointment. CONTACTID or PC_CADDIE_ID_IN selects the contact.
    ''' </summary>
    Private Function SaveContact(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim cid As String = ""
        Dim pccId As String = ""
        Dim pccId_in As String = ""
        Dim title As String = ""
        Dim givenName As String = ""
        Dim surname As String = ""
        Dim initials As String = ""
        Dim birthday As String = ""
        Dim intDate As Integer
        Dim dateBirthday As Nullable(Of DateTime) = Nothing
        Dim homeStreet As String = ""
        Dim homePostCode As String = ""
        Dim homeTown As String = ""
        Dim homeCountry As String = ""
        Dim homePhone As String = ""
        Dim companyName As String = ""
        Dim department As String = ""
        Dim officePhone As String = ""
        Dim companyPhone As String = ""
        Dim faxOfficeNumber As String = ""
        Dim mobile1 As String = ""
        Dim mail1 As String = ""
        Dim mail2 As String = ""
        Dim mail3 As String = ""
        Dim businessStreet As String = ""
        Dim businessPostCode As String = ""
        Dim businessTown As String = ""
        Dim businessCountry As String = ""
        Dim businessPhone As String = ""
        Dim businessMobile As String = ""
        Dim businessFax As String = ""
        Dim businessWeb As String = ""
        Dim paramName As String
        Dim hasPccId As Boolean = False
        Dim hasTitle As Boolean = False
        Dim hasGivenName As Boolean = False
        Dim hasSurname As Boolean = False
        Dim hasInitials As Boolean = False
        Dim hasBirthday As Boolean = False
        Dim hasHomeStreet As Boolean = False
        Dim hasHomePostCode As Boolean = False
        Dim hasHomeTown As Boolean = False
        Dim hasHomeCountry As Boolean = False
        Dim hasHomePhone As Boolean = False
        Dim hasCompanyName As Boolean = False
        Dim hasDepartment As Boolean = False
        Dim hasOfficePhone As Boolean = False
        Dim hasCompanyPhone As Boolean = False
        Dim hasFaxOfficeNumber As Boolean = False
        Dim hasMobile1 As Boolean = False
        Dim hasMail1 As Boolean = False
        Dim hasMail2 As Boolean = False
        Dim hasMail3 As Boolean = False
        Dim hasBusinessStreet As Boolean = False
        Dim hasBusinessPostCode As Boolean = False
        Dim hasBusinessTown As Boolean = False
        Dim hasBusinessCountry As Boolean = False
        Dim hasBusinessPhone As Boolean = False
        Dim hasBusinessMobile As Boolean = False
        Dim hasBusinessFax As Boolean = False
        Dim hasBusinessWeb As Boolean = False
        Dim appError As Exception
        Dim ctr As Integer

        If prvConnector Is Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, "NOT_CONNECTED_TO_MAILBOX")
        End If
        ' The accepted names are the ones GetContactById emits, with PRIMARY_PHONE, PRIMARY_FAX
        ' and the others spelled the same. A contact read with GETCONTACT can therefore be edited
        ' and sent back with SAVECONTACT.
        For ctr = 0 To whatParams.Length - 1
            paramName = whatParams(ctr).GetName.Trim.ToUpper

            Select Case paramName
                Case "CONTACTID"
                    cid = whatParams(ctr).GetValue.Trim
                Case "PC_CADDIE_ID_IN"
                    pccId_in = whatParams(ctr).GetValue.Trim
                Case "PC_CADDIE_ID"
                    pccId = whatParams(ctr).GetValue.Trim
                    hasPccId = True
                Case "TITLE"
                    title = whatParams(ctr).GetValue.Trim
                    hasTitle = True
                Case "GIVEN_NAME"
                    givenName = whatParams(ctr).GetValue.Trim
                    hasGivenName = True
                Case "INITIALS"
                    initials = whatParams(ctr).GetValue.Trim
                    hasInitials = True
                Case "SURNAME"
                    surname = whatParams(ctr).GetValue.Trim
                    hasSurname = True
                Case "BIRTHDAY"
                    birthday = whatParams(ctr).GetValue.Trim
                    hasBirthday = True
                Case "HOME_STREET"
                    homeStreet = whatParams(ctr).GetValue.Trim
                    hasHomeStreet = True
                Case "HOME_POST_CODE"
                    homePostCode = whatParams(ctr).GetValue.Trim
                    hasHomePostCode = True
                Case "HOME_TOWN"
                    homeTown = whatParams(ctr).GetValue.Trim
                    hasHomeTown = True
                Case "HOME_COUNTRY"
                    homeCountry = whatParams(ctr).GetValue.Trim
                    hasHomeCountry = True
                Case "COMPANY_NAME"
                    companyName = whatParams(ctr).GetValue.Trim
                    hasCompanyName = True
                Case "DEPARTMENT"
                    department = whatParams(ctr).GetValue.Trim
                    hasDepartment = True
                Case "PRIMARY_PHONE"
                    officePhone = whatParams(ctr).GetValue.Trim
                    hasOfficePhone = True
                Case "PRIMARY_FAX"
                    faxOfficeNumber = whatParams(ctr).GetValue.Trim
                    hasFaxOfficeNumber = True
                Case "HOME_PHONE"
                    homePhone = whatParams(ctr).GetValue.Trim
                    hasHomePhone = True
                Case "MOBILE_PHONE"
                    mobile1 = whatParams(ctr).GetValue.Trim
                    hasMobile1 = True
                Case "COMPANY_PHONE"
                    companyPhone = whatParams(ctr).GetValue.Trim
                    hasCompanyPhone = True
                Case "MAIL_1"
                    mail1 = whatParams(ctr).GetValue.Trim
                    hasMail1 = True
                Case "MAIL_2"
                    mail2 = whatParams(ctr).GetValue.Trim
                    hasMail2 = True
                Case "MAIL_3"
                    mail3 = whatParams(ctr).GetValue.Trim
                    hasMail3 = True
                Case "BUSINESS_STREET"
                    businessStreet = whatParams(ctr).GetValue.Trim
                    hasBusinessStreet = True
                Case "BUSINESS_POST_CODE"
                    businessPostCode = whatParams(ctr).GetValue.Trim
                    hasBusinessPostCode = True
                Case "BUSINESS_TOWN"
                    businessTown = whatParams(ctr).GetValue.Trim
                    hasBusinessTown = True
                Case "BUSINESS_COUNTRY"
                    businessCountry = whatParams(ctr).GetValue.Trim
                    hasBusinessCountry = True
                Case "BUSINESS_PHONE"
                    businessPhone = whatParams(ctr).GetValue.Trim
                    hasBusinessPhone = True
                Case "BUSINESS_MOBILE"
                    businessMobile = whatParams(ctr).GetValue.Trim
                    hasBusinessMobile = True
                Case "BUSINESS_FAX"
                    businessFax = whatParams(ctr).GetValue.Trim
                    hasBusinessFax = True
                Case "BUSINESS_WEB"
                    businessWeb = whatParams(ctr).GetValue.Trim
                    hasBusinessWeb = True
            End Select

        Next
        ' At least one identifier is required. Both are passed to the connector when both are
        ' present.
        If cid.Length = 0 AndAlso pccId_in.Length = 0 Then
            Return New FunctionProcessResponse(RESULT_ERR, "MISSING_CONTACT_ID")
        End If

        ' A BIRTHDAY that is empty, non-numeric, outside the exclusive range
        ' 19010101..21001231 or not a real day clears hasBirthday. It is then treated as
        ' not sent rather than reported as an error.
        If birthday.Length > 0 AndAlso IsNumeric(birthday) Then
            intDate = CInt(birthday)
            If intDate > 19010101 AndAlso intDate < 21001231 Then
                Try
                    dateBirthday = GetDateFromNumber(intDate)
                Catch ex As Exception
                    hasBirthday = False
                End Try

            Else
                hasBirthday = False
            End If
        Else
            hasBirthday = False
        End If
        Try
            ' Arguments go in strict has-flag/value pairs, with title last. Reordering a pair here
            ' would pass one field's value under another field's flag.
            prvConnector.SaveContact(cid, pccId_in,
                                     hasPccId, pccId,
                                     hasGivenName, givenName,
                                     hasInitials, initials,
                                     hasSurname, surname,
                                     hasBirthday, dateBirthday,
                                     hasHomeStreet, homeStreet,
                                     hasHomePostCode, homePostCode,
                                     hasHomeTown, homeTown,
                                     hasHomeCountry, homeCountry,
                                     hasCompanyName, companyName,
                                     hasDepartment, department,
                                     hasOfficePhone, officePhone,
                                     hasFaxOfficeNumber, faxOfficeNumber,
                                     hasHomePhone, homePhone,
                                     hasMobile1, mobile1,
                                     hasCompanyPhone, companyPhone,
                                     hasMail1, mail1,
                                     hasMail2, mail2,
                                     hasMail3, mail3,
                                     hasBusinessStreet, businessStreet,
                                     hasBusinessPostCode, businessPostCode,
                                     hasBusinessTown, businessTown,
                                     hasBusinessCountry, businessCountry,
                                     hasBusinessPhone, businessPhone,
                                     hasBusinessMobile, businessMobile,
                                     hasBusinessFax, businessFax,
                                     hasBusinessWeb, businessWeb,
                                     hasTitle, title)
        Catch ex As Exception
            appError = ex
        End Try

        If appError Is Nothing Then
            Return New FunctionProcessResponse(RESULT_OK, "<RESULTPARAM><NAME>SAVED</NAME><VALUE>TRUE</VALUE></RESULTPARAM>")
        Else
            Return New FunctionProcessResponse(RESULT_ERR, appError.Message)
        End If
    End Function

    ''' <summary>
    ''' Lists the unique ids of contacts in the Contacts folder. The list can be filtered by an
    ''' optional AFTER_DATE in yyyyMMdd[:HHmmss] form and by whether the pcc id property is set.
    ''' </summary>
    Private Function GetContacts(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim dateString As String = ""
        Dim pccIdFilter As String = ""
        Dim paramName As String
        Dim ctr As Integer
        Dim dateUsed As Nullable(Of Date)
        Dim caddieIdCheck As mdEnums.PC_CADDIE_ID_USAGETYPE
        Dim error1 As Exception
        Dim result() As Item
        Dim sbuilder As New System.Text.StringBuilder()
        Dim contactFromList As Item
        Dim sublist() As String
        Dim dateInt As Integer
        Dim year As Integer
        Dim month As Integer
        Dim day As Integer
        Dim hour As Integer
        Dim minute As Integer
        Dim second As Integer

        If prvConnector Is Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, "NOT_CONNECTED_TO_MAILBOX")
        End If

        For ctr = 0 To whatParams.Length - 1
            ' Names here are uppercased but not trimmed, so " AFTER_DATE" with a leading space is
            ' ignored. The same is true in GetContactById.
            paramName = whatParams(ctr).GetName.ToUpper
            Select Case paramName
                Case "AFTER_DATE"
                    dateString = whatParams(ctr).GetValue.Trim

                Case "PC_CADDIE_ID"
                    ' The filter value is uppercased, so "set", "Set" and "SET" all select the
                    ' PropertySet filter below.
                    pccIdFilter = whatParams(ctr).GetValue.Trim.ToUpper

            End Select
        Next

        ' Without AFTER_DATE, dateUsed stays Nothing and the connector is called with no date
        ' limit.
        If dateString.Length > 0 Then
            sublist = dateString.Split(":"c)
            If sublist.Length > 0 Then
                sublist(0) = sublist(0).Trim
                ' Only the part before the first colon must be eight numeric characters. Anything
                ' else, such as 2024-03-15, fails as INVALID_DATE_FORMAT.
                If sublist(0).Length = 8 AndAlso IsNumeric(sublist(0)) Then
                    dateInt = CInt(sublist(0))
                    ' The first part is split as yyyyMMdd. For 20240315 that gives year = 2024,
                    ' month = (20240315 - 20240000) \ 100 = 3 and day = 20240315 - 20240300 = 15.
                    year = dateInt \ 10000
                    month = (dateInt - (year * 10000)) \ 100
                    day = dateInt - ((year * 10000) + (month * 100))
                    ' The time part is optional. When it is absent, not exactly six characters
                    ' or not numeric, hour, minute and second stay 0 and the date is used at
                    ' midnight with no error. A time part of 093000 gives 9, 30 and 0.
                    If sublist.Length = 2 AndAlso sublist(1).Trim.Length = 6 AndAlso IsNumeric(sublist(1)) Then
                        dateInt = CInt(sublist(1))
                        hour = dateInt \ 10000
                        minute = (dateInt - (hour * 10000)) \ 100
                        second = dateInt - ((hour * 10000) + (minute * 100))
                    End If
                    ' The Date constructor rejects impossible values, so 20240230 or a time of
                    ' 250000 leaves error1 set. That is reported as INVALID_DATE_FORMAT before the
                    ' connector is called.
                    Try
                        Dim tempDate As New Date(year, month, day, hour, minute, second)
                        dateUsed = tempDate
                    Catch ex As Exception
                        error1 = ex
                    End Try
                    If error1 IsNot Nothing Then
                        Return New FunctionProcessResponse(RESULT_ERR, "INVALID_DATE_FORMAT")
                    End If
                Else
                    Return New FunctionProcessResponse(RESULT_ERR, "INVALID_DATE_FORMAT")
                End If
            End If
        End If
        ' An empty filter means the property is ignored. "SET" asks for contacts that have it, and
        ' any other non-empty value, such as "NO", asks for contacts that do not.
        If pccIdFilter.Length = 0 Then
            caddieIdCheck = mdEnums.PC_CADDIE_ID_USAGETYPE.NotUsed
        ElseIf pccIdFilter.CompareTo("SET") = 0 Then
            caddieIdCheck = mdEnums.PC_CADDIE_ID_USAGETYPE.PropertySet
        Else
            caddieIdCheck = mdEnums.PC_CADDIE_ID_USAGETYPE.PropertyUnset
        End If

        Try
            ' Only items of class IPM.Contact are requested from the Contacts folder, with the
            ' optional date and the pcc-id filter.
            result = prvConnector.GetAllItemsFromFolder(WellKnownFolderName.Contacts,
                                        dateUsed,
                                        "IPM.Contact",
                                        caddieIdCheck)
        Catch ex As Exception
            error1 = ex
        End Try

        If error1 Is Nothing Then
            sbuilder = New Text.StringBuilder
            For ctr = 0 To result.Length - 1
                contactFromList = result(ctr)
                ' Ids are numbered ITEM0, ITEM1 and so on in the order the connector returned
                ' them. An empty result gives RESULT_OK with an empty value.
                AddProperty(sbuilder, "ITEM" & ctr.ToString, contactFromList.Id.UniqueId)
            Next
            Return New FunctionProcessResponse(RESULT_OK, sbuilder.ToString)
        Else
            Return New FunctionProcessResponse(RESULT_ERR, error1.Message)
        End If
    End Function

    ''' <summary>
    ''' Reads one contact, found by CONTACTID or PC_CADDIE_ID, and returns its fields under the same
    ''' names SaveContact accepts. CONTACT_FOUND says whether the contact exists.
    ''' </summary>
    Private Function GetContactById(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim contactId As String
        Dim birthday As DateTime
        Dim intDat As Integer
        Dim paramName As String
        Dim pccid As String = ""
        Dim ctr As Integer
        Dim contactFound As Contact
        Dim sbuilder As System.Text.StringBuilder

        'Consts
        Dim tagTitle As String = "TITLE"
        Dim tagGivenName As String = "GIVEN_NAME"
        Dim tagSurname As String = "SURNAME"
        Dim tagBirthday As String = "BIRTHDAY"
        Dim tagHomeStreet As String = "HOME_STREET"
        Dim tagHomePostCode As String = "HOME_POST_CODE"
        Dim tagHomeTown As String = "HOME_TOWN"
        Dim tagMail1 As String = "MAIL_1"
        Dim tagMail2 As String = "MAIL_2"
        Dim tagMail3 As String = "MAIL_3"
        Dim tagBusinessStreet As String = "BUSINESS_STREET"
        Dim tagBusinessPostCode As String = "BUSINESS_POST_CODE"
        Dim tagBusinessTown As String = "BUSINESS_TOWN"
        If prvConnector Is Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, "NOT_CONNECTED_TO_MAILBOX")
        End If

        contactId = ""

        pccid = ""

        For ctr = 0 To whatParams.Length - 1
            paramName = whatParams(ctr).GetName.ToUpper

            If paramName.CompareTo("CONTACTID") = 0 Then
                contactId = whatParams(ctr).GetValue.Trim
            ElseIf paramName.CompareTo("PC_CADDIE_ID") = 0 Then
                pccid = whatParams(ctr).GetValue.Trim

            End If
        Next
        If contactId.Length = 0 AndAlso pccid.Length = 0 Then
            Return New FunctionProcessResponse(RESULT_ERR, "MISSING_PARAMETER_CONTACTID")
        End If

        ' Both identifiers are handed to the connector, which chooses how to look the contact up.
        ' Nothing means no match and gives CONTACT_FOUND = FALSE with RESULT_OK.
        contactFound = prvConnector.GetContact(contactId, pccid)

        If contactFound Is Nothing Then
            Return New FunctionProcessResponse(RESULT_OK, "<RESULTPARAM><NAME>CONTACT_FOUND</NAME><VALUE>FALSE</VALUE></RESULTPARAM>")
        End If

        sbuilder = New Text.StringBuilder()

        AddProperty(sbuilder, "CONTACT_FOUND", "TRUE")
        Try
            ' TITLE is filled from the contact's JobTitle.
            AddProperty(sbuilder, tagTitle, contactFound.JobTitle)
        Catch ex As Exception

        End Try
        Try
            AddProperty(sbuilder, tagGivenName, contactFound.GivenName)
        Catch ex As Exception

        End Try
        Try
            AddProperty(sbuilder, "INITIALS", contactFound.Initials)
        Catch ex As Exception

        End Try
        Try
            AddProperty(sbuilder, tagSurname, contactFound.Surname)
        Catch ex As Exception

        End Try

        ' The address fields are sent only when the contact has that address entry. The Contains
        ' check avoids reading a key that is not there.
        If contactFound.PhysicalAddresses.Contains(PhysicalAddressKey.Home) Then
            Try
                AddProperty(sbuilder, tagHomeStreet, contactFound.PhysicalAddresses.Item(PhysicalAddressKey.Home).Street)
            Catch ex As Exception

            End Try
            Try
                AddProperty(sbuilder, tagHomePostCode, contactFound.PhysicalAddresses.Item(PhysicalAddressKey.Home).PostalCode)
            Catch ex As Exception

            End Try
            Try
                AddProperty(sbuilder, tagHomeTown, contactFound.PhysicalAddresses.Item(PhysicalAddressKey.Home).City)
            Catch ex As Exception

            End Try
            Try
                AddProperty(sbuilder, "HOME_COUNTRY", contactFound.PhysicalAddresses.Item(PhysicalAddressKey.Home).CountryOrRegion)
            Catch ex As Exception

            End Try
        End If
        If contactFound.PhysicalAddresses.Contains(PhysicalAddressKey.Business) Then
            Try
                AddProperty(sbuilder, tagBusinessStreet, contactFound.PhysicalAddresses.Item(PhysicalAddressKey.Business).Street)
            Catch ex As Exception

            End Try
            Try
                AddProperty(sbuilder, tagBusinessPostCode, contactFound.PhysicalAddresses.Item(PhysicalAddressKey.Business).PostalCode)
            Catch ex As Exception

            End Try
            Try
                AddProperty(sbuilder, tagBusinessTown, contactFound.PhysicalAddresses.Item(PhysicalAddressKey.Business).City)
            Catch ex As Exception

            End Try
            Try
                AddProperty(sbuilder, "BUSINESS_COUNTRY", contactFound.PhysicalAddresses.Item(PhysicalAddressKey.Business).CountryOrRegion)
            Catch ex As Exception

            End Try
        End If
        Try
            AddProperty(sbuilder, "COMPANY_NAME", contactFound.CompanyName)
        Catch ex As Exception

        End Try
        Try
            AddProperty(sbuilder, "DEPARTMENT", contactFound.Department)
        Catch ex As Exception

        End Try
        Try
            If contactFound.PhoneNumbers.Contains(PhoneNumberKey.PrimaryPhone) Then
                AddProperty(sbuilder, "PRIMARY_PHONE", contactFound.PhoneNumbers(PhoneNumberKey.PrimaryPhone))
            End If
        Catch ex As Exception

        End Try
        Try
            If contactFound.PhoneNumbers.Contains(PhoneNumberKey.HomeFax) Then
                ' PRIMARY_FAX is read from the HomeFax entry, not from a business fax key.
                ' BUSINESS_FAX below comes from BusinessFax.
                AddProperty(sbuilder, "PRIMARY_FAX", contactFound.PhoneNumbers(PhoneNumberKey.HomeFax))
            End If
        Catch ex As Exception

        End Try
        Try
            If contactFound.PhoneNumbers.Contains(PhoneNumberKey.HomePhone) Then
                AddProperty(sbuilder, "HOME_PHONE", contactFound.PhoneNumbers(PhoneNumberKey.HomePhone))
            End If
        Catch ex As Exception

        End Try
        Try
            If contactFound.PhoneNumbers.Contains(PhoneNumberKey.MobilePhone) Then
                AddProperty(sbuilder, "MOBILE_PHONE", contactFound.PhoneNumbers(PhoneNumberKey.MobilePhone))
            End If
        Catch ex As Exception

        End Try
        Try
            If contactFound.PhoneNumbers.Contains(PhoneNumberKey.CompanyMainPhone) Then
                AddProperty(sbuilder, "COMPANY_PHONE", contactFound.PhoneNumbers(PhoneNumberKey.CompanyMainPhone))
            End If
        Catch ex As Exception

        End Try
        Try
            If contactFound.PhoneNumbers.Contains(PhoneNumberKey.BusinessPhone) Then
                AddProperty(sbuilder, "BUSINESS_PHONE", contactFound.PhoneNumbers(PhoneNumberKey.BusinessPhone))
            End If
        Catch ex As Exception

        End Try
        Try
            If contactFound.PhoneNumbers.Contains(PhoneNumberKey.BusinessPhone2) Then
                ' BUSINESS_MOBILE is read from the BusinessPhone2 entry.
                AddProperty(sbuilder, "BUSINESS_MOBILE", contactFound.PhoneNumbers(PhoneNumberKey.BusinessPhone2))
            End If
        Catch ex As Exception

        End Try
        Try
            If contactFound.PhoneNumbers.Contains(PhoneNumberKey.BusinessFax) Then
                AddProperty(sbuilder, "BUSINESS_FAX", contactFound.PhoneNumbers(PhoneNumberKey.BusinessFax))

            End If
        Catch ex As Exception

        End Try
        Try
            If contactFound.EmailAddresses.Contains(EmailAddressKey.EmailAddress1) Then
                AddProperty(sbuilder, tagMail1, contactFound.EmailAddresses(EmailAddressKey.EmailAddress1).Address)
            End If
        Catch ex As Exception

        End Try
        Try
            If contactFound.EmailAddresses.Contains(EmailAddressKey.EmailAddress2) Then
                AddProperty(sbuilder, tagMail2, contactFound.EmailAddresses(EmailAddressKey.EmailAddress2).Address)
            End If

        Catch ex As Exception

        End Try
        Try
            If contactFound.EmailAddresses.Contains(EmailAddressKey.EmailAddress3) Then
                AddProperty(sbuilder, tagMail3, contactFound.EmailAddresses(EmailAddressKey.EmailAddress3).Address)
            End If
        Catch ex As Exception

        End Try
        Try
            If contactFound.Birthday.HasValue Then
                birthday = contactFound.Birthday.Value
                ' The birthday is packed as a yyyyMMdd integer, so 4 July 1985 becomes 19850704.
                ' This is the form AddContact and SaveContact parse back.
                intDat = birthday.Year * 10000 + birthday.Month * 100 + birthday.Day
                AddProperty(sbuilder, tagBirthday, intDat.ToString)
            End If

        Catch ex As Exception

        End Try
        Try
            AddProperty(sbuilder, "BUSINESS_WEB", contactFound.BusinessHomePage)
        Catch ex As Exception

        End Try
        ' The pccid variable is reused to hold the id read from the contact's extended property.
        ' PC_CADDIE_ID is sent only when that id is non-blank.
        pccid = Me.GetPC_CADDIE_IdFromItem(contactFound)
        If pccid.Length > 0 Then AddProperty(sbuilder, "PC_CADDIE_ID", pccid)

        Return New FunctionProcessResponse(RESULT_OK, sbuilder.ToString)
    End Function

    ''' <summary>
    ''' Returns the trimmed value of the item's extended property whose property set matches the
    ''' connector's pcc-id GUID. Returns "" when not connected, when no property matches, or when
    ''' the matching value is Nothing.
    ''' </summary>
    Private Function GetPC_CADDIE_IdFromItem(ByVal whatItem As Item) As String
        Dim pcc_id As String = ""
        Dim prop As ExtendedProperty

        If prvConnector Is Nothing Then
            Return ""

        Else
            For Each prop In whatItem.ExtendedProperties
                ' The scan stops at the first property in the matching set, even if its value is
                ' Nothing, so only the first such property is ever read.
                If prop.PropertyDefinition.PropertySetId.Value.CompareTo(prvConnector.GetPC_CADDIE_ID_PropGuid) = 0 Then
                    If prop.Value IsNot Nothing Then
                        pcc_id = prop.Value.ToString.Trim
                    End If
                    Exit For
                End If
            Next
        End If
        Return pcc_id
    End Function


#End Region

#Region "Helpers"
    ''' <summary>
    ''' Appends one
    ''' &lt;RESULTPARAM&gt;&lt;NAME&gt;...&lt;/NAME&gt;&lt;VALUE&gt;...&lt;/VALUE&gt;&lt;/RESULTPARAM&gt;
    ''' element to the buffer. A Nothing value, or one that is blank after trimming, appends
    ''' nothing, which is why absent fields never appear in responses.
    ''' </summary>
    Private Sub AddProperty(ByVal buffer As System.Text.StringBuilder, ByVal propName As String, ByVal propValue As String)
        If propValue Is Nothing Then
            Exit Sub
        End If
        propValue = propValue.Trim
        If propValue.Length = 0 Then
            Exit Sub
        End If
        ' The name is trimmed and uppercased and the value is XML-escaped. AddProperty(sb, "
        ' subject ", " A & B ") appends <NAME>SUBJECT</NAME> with <VALUE>A &amp; B</VALUE>.
        buffer.Append("<RESULTPARAM><NAME>" & propName.Trim.ToUpper & _
        "</NAME><VALUE>" & System.Security.SecurityElement.Escape(propValue) & "</VALUE></RESULTPARAM>")
    End Sub

    ''' <summary>
    ''' Only drops the reference to the connector; nothing is sent to the server. The next mailbox
    ''' call gets NOT_CONNECTED_TO_MAILBOX, and the result is DISCONNECTED even when nothing was
    ''' connected.
    ''' </summary>
    Private Function DisconnectMailbox() As TcpIpComLogic.FunctionProcessResponse
        If prvConnector IsNot Nothing Then prvConnector = Nothing
        Return New TcpIpComLogic.FunctionProcessResponse(RESULT_OK, "DISCONNECTED")
    End Function

    ''' <summary>
    ''' Deletes one item found by ITEM_ID or PC_CADDIE_ID. ITEM_TYPE is passed to the connector
    ''' uppercased, and the response has an empty value on success.
    ''' </summary>
    Private Function DeleteItem(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim itemId As String = ""
        Dim pcc_id As String = ""
        Dim itemType As String = ""
        Dim hardDeleteStr As String = ""
        Dim paramName As String
        Dim ctr As Integer
        Dim hard_delete As Boolean
        Dim error1 As Exception

        If prvConnector Is Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, "NOT_CONNECTED_TO_MAILBOX")
        End If

        For ctr = 0 To whatParams.Length - 1
            paramName = whatParams(ctr).GetName.Trim.ToUpper
            Select Case paramName
                Case "ITEM_ID"
                    itemId = whatParams(ctr).GetValue.Trim
                Case "ITEM_TYPE"
                    itemType = whatParams(ctr).GetValue.Trim.ToUpper
                Case "HARD_DELETE"
                    hardDeleteStr = whatParams(ctr).GetValue.Trim
                Case "PC_CADDIE_ID"
                    pcc_id = whatParams(ctr).GetValue.Trim
            End Select
        Next
        If itemId.Length = 0 AndAlso pcc_id.Length = 0 Then
            Return New FunctionProcessResponse(RESULT_ERR, "MISSING_PARAMETER_ITEM_ID")
        End If

        ' HARD_DELETE is compared without uppercasing, so only the exact text "TRUE" selects a
        ' hard delete, and "true" gives the default.
        If hardDeleteStr.Length > 0 AndAlso hardDeleteStr.CompareTo("TRUE") = 0 Then
            hard_delete = True
        End If
        Try
            ' The last argument is the negation of hard_delete: True unless HARD_DELETE was
            ' "TRUE".
            prvConnector.DeleteItem(itemId, pcc_id, itemType, Not hard_delete)
        Catch ex As Exception
            error1 = ex
        End Try
        If error1 IsNot Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, error1.Message)
        Else
            Return New FunctionProcessResponse(RESULT_OK, "")
        End If
    End Function

    ''' <summary>
    ''' Asks the connector for the current sync state of one calendar and returns it as SYNC_STATE.
    ''' A blank result gives RESULT_OK with no elements.
    ''' </summary>
    Private Function GetSyncStateForCalendar(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse

        Dim calendarName As String = ""
        Dim result As String = ""
        Dim ctr As Integer
        Dim paramName As String
        Dim error1 As Exception
        Dim sbuilder As New System.Text.StringBuilder()

        If prvConnector Is Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, "NOT_CONNECTED_TO_MAILBOX")
        End If
        For ctr = 0 To whatParams.Length - 1
            paramName = whatParams(ctr).GetName.Trim().ToUpper()
            ' This handler reads the calendar from CALENDAR, as the changed and deleted handlers
            ' do, while the appointment-list handlers use CALENDAR_NAME.
            If paramName = "CALENDAR" Then
                calendarName = whatParams(ctr).GetValue.Trim()
            End If
        Next
        If calendarName.Length = 0 Then
            Return New FunctionProcessResponse(RESULT_ERR, "CALENDAR_NAME_NOT_SET")
        End If
        Try
            result = prvConnector.GetSyncStateForCalendar(calendarName)
        Catch ex As Exception
            error1 = ex
        End Try
        If error1 Is Nothing Then
            Me.AddProperty(sbuilder, "SYNC_STATE", result)
            Return New FunctionProcessResponse(RESULT_OK, sbuilder.ToString)
        Else
            Return New FunctionProcessResponse(RESULT_ERR, error1.Message)
        End If

    End Function

    ''' <summary>
    ''' Returns the ids of appointments deleted from a calendar since the sync state given in
    ''' SYNC_STATE, together with the new sync state. CALENDAR is required and SYNC_STATE is
    ''' optional.
    ''' </summary>
    Private Function GetDeletedAppointmentIds(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim paramsNum As Integer
        Dim results As List(Of String)
        Dim paramName As String
        Dim error1 As Exception
        Dim syncState As String = ""
        Dim calendarNameStr As String = ""
        Dim lastSyncState As String = ""
        Dim ctr As Integer
        Dim sbuilder As New System.Text.StringBuilder()
        If prvConnector Is Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, "NOT_CONNECTED_TO_MAILBOX")
        End If

        paramsNum = whatParams.Length
        For ctr = 0 To paramsNum - 1
            paramName = whatParams(ctr).GetName.Trim.ToUpper
            Select Case paramName
                Case "SYNC_STATE"
                    lastSyncState = whatParams(ctr).GetValue.Trim
                Case "CALENDAR"
                    calendarNameStr = whatParams(ctr).GetValue.Trim

            End Select

        Next

        If calendarNameStr.Length = 0 Then
            Return New FunctionProcessResponse(RESULT_ERR, "CALENDAR_NAME_NOT_SET")
        End If

        Try
            ' An absent SYNC_STATE is passed as "". The value left in syncState after the call is
            ' what goes back to the client.
            results = prvConnector.GetDeletedAppointments(lastSyncState, calendarNameStr, syncState)
        Catch ex As Exception
            error1 = ex
        End Try

        If error1 Is Nothing Then
            Me.AddProperty(sbuilder, "SYNC_STATE", syncState)
            paramsNum = results.Count
            For ctr = 0 To paramsNum - 1
                ' Numbering follows the list position and AddProperty skips blank ids. A list of
                ' "a", "", "c" therefore gives APPOINTMENT0 and APPOINTMENT2 with no APPOINTMENT1.
                Me.AddProperty(sbuilder, "APPOINTMENT" & ctr.ToString, results(ctr))
            Next
            Return New FunctionProcessResponse(RESULT_OK, sbuilder.ToString)
        Else
            Return New FunctionProcessResponse(RESULT_ERR, error1.Message)
        End If
    End Function

    ''' <summary>
    ''' Same flow as GetDeletedAppointmentIds, but for appointments changed since the given sync
    ''' state. The ids come back as APPOINTMENTn after SYNC_STATE, with the same gaps for blank ids.
    ''' </summary>
    Private Function GetChangedAppointmentIds(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim paramsNum As Integer
        Dim results As List(Of String)
        Dim paramName As String
        Dim error1 As Exception
        Dim syncState As String = ""
        Dim calendarNameStr As String = ""
        Dim lastSyncState As String = ""
        Dim ctr As Integer
        Dim sbuilder As New System.Text.StringBuilder()
        If prvConnector Is Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, "NOT_CONNECTED_TO_MAILBOX")
        End If

        paramsNum = whatParams.Length
        For ctr = 0 To paramsNum - 1
            paramName = whatParams(ctr).GetName.Trim.ToUpper
            Select Case paramName
                Case "SYNC_STATE"
                    lastSyncState = whatParams(ctr).GetValue.Trim
                Case "CALENDAR"
                    calendarNameStr = whatParams(ctr).GetValue.Trim

            End Select

        Next

        If calendarNameStr.Length = 0 Then
            Return New FunctionProcessResponse(RESULT_ERR, "CALENDAR_NAME_NOT_SET")
        End If

        Try
            results = prvConnector.GetChangedAppointments(lastSyncState, calendarNameStr, syncState)
        Catch ex As Exception
            error1 = ex
        End Try

        If error1 Is Nothing Then
            Me.AddProperty(sbuilder, "SYNC_STATE", syncState)
            paramsNum = results.Count
            For ctr = 0 To paramsNum - 1
                Me.AddProperty(sbuilder, "APPOINTMENT" & ctr.ToString, results(ctr))
            Next
            Return New FunctionProcessResponse(RESULT_OK, sbuilder.ToString)
        Else
            Return New FunctionProcessResponse(RESULT_ERR, error1.Message)
        End If
    End Function

    ''' <summary>
    ''' Returns the ids of changed contacts since the given sync state, as CONTACTn elements after
    ''' the new SYNC_STATE. It has no calendar parameter and SYNC_STATE is optional.
    ''' </summary>
    Private Function GetChangedContactIds(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim paramsNum As Integer
        Dim results As List(Of String)
        Dim paramName As String
        Dim error1 As Exception
        Dim syncState As String = ""
        Dim lastSyncState As String = ""
        Dim ctr As Integer
        Dim sbuilder As New System.Text.StringBuilder()

        If prvConnector Is Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, "NOT_CONNECTED_TO_MAILBOX")
        End If

        paramsNum = whatParams.Length
        For ctr = 0 To paramsNum - 1
            paramName = whatParams(ctr).GetName.Trim.ToUpper
            Select Case paramName
                Case "SYNC_STATE"
                    lastSyncState = whatParams(ctr).GetValue.Trim
            End Select

        Next

        Try
            results = prvConnector.GetChangedContacts(lastSyncState, syncState)
        Catch ex As Exception
            error1 = ex
        End Try

        If error1 Is Nothing Then
            Me.AddProperty(sbuilder, "SYNC_STATE", syncState)
            paramsNum = results.Count
            For ctr = 0 To paramsNum - 1
                Me.AddProperty(sbuilder, "CONTACT" & ctr.ToString, results(ctr))
            Next
            Return New FunctionProcessResponse(RESULT_OK, sbuilder.ToString)
        Else
            Return New FunctionProcessResponse(RESULT_ERR, error1.Message)
        End If
    End Function

    ''' <summary>
    ''' Creates a new contact from the given fields and returns its id as ContactId. Unlike
    ''' SaveContact there are no has-flags: every field is passed, with "" for absent ones.
    ''' </summary>
    Private Function AddContact(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim cid As String = ""
        Dim pccId As String = ""
        Dim title As String = ""
        Dim givenName As String = ""
        Dim surname As String = ""
        Dim initials As String = ""
        Dim birthday As String = ""
        Dim intDate As Integer
        Dim dateBirthday As Nullable(Of DateTime) = Nothing
        Dim homeStreet As String = ""
        Dim homePostCode As String = ""
        Dim homeTown As String = ""
        Dim homeCountry As String = ""
        Dim homePhone As String = ""
        Dim companyName As String = ""
        Dim department As String = ""
        Dim officePhone As String = ""
        Dim companyPhone As String = ""
        Dim faxOfficeNumber As String = ""
        Dim mobile1 As String = ""
        Dim mail1 As String = ""
        Dim mail2 As String = ""
        Dim mail3 As String = ""
        Dim businessStreet As String = ""
        Dim businessPostCode As String = ""
        Dim businessTown As String = ""
        Dim businessCountry As String = ""
        Dim businessPhone As String = ""
        Dim businessMobile As String = ""
        Dim businessFax As String = ""
        Dim businessWeb As String = ""
        Dim paramName As String
        Dim appError As Exception
        Dim ctr As Integer

        If prvConnector Is Nothing Then
            Return New FunctionProcessResponse(RESULT_ERR, "NOT_CONNECTED_TO_MAILBOX")
        End If
        For ctr = 0 To whatParams.Length - 1
            paramName = whatParams(ctr).GetName.Trim.ToUpper

            Select Case paramName
                Case "TITLE"
                    title = whatParams(ctr).GetValue.Trim
                Case "GIVEN_NAME"
                    givenName = whatParams(ctr).GetValue.Trim
                Case "INITIALS"
                    initials = whatParams(ctr).GetValue.Trim
                Case "SURNAME"
                    surname = whatParams(ctr).GetValue.Trim
                Case "BIRTHDAY"
                    birthday = whatParams(ctr).GetValue.Trim
                Case "HOME_STREET"
                    homeStreet = whatParams(ctr).GetValue.Trim
                Case "HOME_POST_CODE"
                    homePostCode = whatParams(ctr).GetValue.Trim
                Case "HOME_TOWN"
                    homeTown = whatParams(ctr).GetValue.Trim
                Case "HOME_COUNTRY"
                    homeCountry = whatParams(ctr).GetValue.Trim
                Case "COMPANY_NAME"
                    companyName = whatParams(ctr).GetValue.Trim
                Case "DEPARTMENT"
                    department = whatParams(ctr).GetValue.Trim
                Case "PRIMARY_PHONE"
                    officePhone = whatParams(ctr).GetValue.Trim
                Case "PRIMARY_FAX"
                    faxOfficeNumber = whatParams(ctr).GetValue.Trim
                Case "HOME_PHONE"
                    homePhone = whatParams(ctr).GetValue.Trim
                Case "MOBILE_PHONE"
                    mobile1 = whatParams(ctr).GetValue.Trim
                Case "COMPANY_PHONE"
                    companyPhone = whatParams(ctr).GetValue.Trim
                Case "MAIL_1"
                    mail1 = whatParams(ctr).GetValue.Trim
                Case "MAIL_2"
                    mail2 = whatParams(ctr).GetValue.Trim
                Case "MAIL_3"
                    mail3 = whatParams(ctr).GetValue.Trim
                Case "BUSINESS_STREET"
                    businessStreet = whatParams(ctr).GetValue.Trim
                Case "BUSINESS_POST_CODE"
                    businessPostCode = whatParams(ctr).GetValue.Trim
                Case "BUSINESS_TOWN"
                    businessTown = whatParams(ctr).GetValue.Trim
                Case "BUSINESS_COUNTRY"
                    businessCountry = whatParams(ctr).GetValue.Trim
                Case "BUSINESS_PHONE"
                    businessPhone = whatParams(ctr).GetValue.Trim
                Case "BUSINESS_MOBILE"
                    businessMobile = whatParams(ctr).GetValue.Trim
                Case "BUSINESS_FAX"
                    businessFax = whatParams(ctr).GetValue.Trim
                Case "BUSINESS_WEB"
                    businessWeb = whatParams(ctr).GetValue.Trim
                Case "PC_CADDIE_ID"
                    pccId = whatParams(ctr).GetValue.Trim
            End Select

        Next

        ' Same yyyyMMdd split and exclusive 19010101..21001231 range as SaveContact, done inline.
        ' Any birthday that fails leaves dateBirthday as Nothing and never fails the request.
        If birthday.Length > 0 AndAlso IsNumeric(birthday) Then
            intDate = CInt(birthday)
            If intDate > 19010101 AndAlso intDate < 21001231 Then

                Try
                    Dim year As Integer = intDate \ 10000
                    Dim month As Integer = (intDate - (year * 10000)) \ 100
                    Dim day As Integer = intDate - ((year * 10000) + (month * 100))
                    Dim tempDate As New Date(year, month, day)
                    dateBirthday = tempDate


                Catch ex As Exception

                End Try

            End If
        End If


        Try
            ' PC_CADDIE_ID is not required here, so an absent one reaches the connector as "".
            cid = prvConnector.AddContact(pccId,
                                    title,
                                    givenName,
                                    initials,
                                    surname,
                                    dateBirthday,
                                    homeStreet,
                                    homePostCode,
                                    homeTown,
                                    homeCountry,
                                    companyName,
                                    department,
                                    officePhone,
                                    faxOfficeNumber,
                                    homePhone,
                                    mobile1,
                                    companyPhone,
                                    mail1,
                                    mail2,
                                    mail3,
                                    businessStreet,
                                    businessPostCode,
                                    businessTown,
                                    businessCountry,
                                    businessPhone,
                                    businessMobile,
                                    businessFax,
                                    businessWeb)
        Catch ex As Exception
            appError = ex
        End Try
        If appError Is Nothing Then
            ' Built by hand, so the name keeps its mixed case ContactId and the id is inserted as
            ' the connector returned it.
            Return New FunctionProcessResponse(RESULT_OK, "<RESULTPARAM><NAME>ContactId</NAME><VALUE>" & cid & "</VALUE></RESULTPARAM>")
        Else
            Return New FunctionProcessResponse(RESULT_ERR, appError.Message)
        End If
    End Function
    ''' <summary>
    ''' Creates the connector that every mailbox handler uses, optionally through a proxy. An
    ''' existing connection to the same mailbox is kept instead of being replaced.
    ''' </summary>
    Private Function ConnectToMailbox(ByVal whatParams() As TcpIpComLogic.FunctionParameter) As TcpIpComLogic.FunctionProcessResponse
        Dim paramsNum As Integer
        Dim paramName As String
        Dim serverUrlStr As String = ""
        Dim domainStr As String = ""
        Dim emailStr As String = ""
        Dim userStr As String = ""
        Dim pwdStr As String = ""
        Dim proxyAddr As String = ""
        Dim proxyPort As String = ""
        Dim portNum As Integer
        Dim ctr As Integer
        Dim useproxyStr As String = ""
        Dim useProxy As Boolean

        paramsNum = whatParams.Length
        For ctr = 0 To paramsNum - 1
            paramName = whatParams(ctr).GetName.ToUpper().Trim()
            Select Case paramName
                Case "EXCHANGE_URL"
                    serverUrlStr = whatParams(ctr).GetValue.Trim
                Case "DOMAIN"
                    domainStr = whatParams(ctr).GetValue.Trim
                Case "USER"
                    userStr = whatParams(ctr).GetValue.Trim
                Case "PWD"
                    ' The password is the only value not trimmed, so spaces at its ends are passed
                    ' to the connector unchanged.
                    pwdStr = whatParams(ctr).GetValue
                Case "EMAIL"
                    emailStr = whatParams(ctr).GetValue.Trim
                Case "USE_PROXY"
                    useproxyStr = whatParams(ctr).GetValue.Trim
                Case "PROXY_ADDR"
                    proxyAddr = whatParams(ctr).GetValue.Trim
                Case "PROXY_PORT"
                    proxyPort = whatParams(ctr).GetValue.Trim
            End Select

        Next

        ' When EMAIL and EXCHANGE_URL both match the current connector, ignoring case, CONNECTED
        ' is returned at once. Changed credentials or proxy settings in such a request are not
        ' applied.
        If emailStr.Length > 0 AndAlso serverUrlStr.Length > 0 AndAlso prvConnector IsNot Nothing Then
            If (emailStr.ToUpper.CompareTo(prvConnector.GetEmail.ToUpper) = 0) AndAlso
                (serverUrlStr.ToUpper.CompareTo(prvConnector.GetServerURL.ToUpper) = 0) Then
                Return New FunctionProcessResponse(RESULT_OK, "CONNECTED")
            End If
        End If
        ' USE_PROXY is compared after uppercasing and trimming, so "true" enables the proxy and
        ' anything else, including an absent value, disables it.
        If useproxyStr.Length = 0 Then
            useProxy = False
        Else
            If useproxyStr.ToUpper().Trim.CompareTo("TRUE") = 0 Then
                useProxy = True
            Else
                useProxy = False
            End If
        End If
        ' The old connector is dropped before the new one is built. If the constructor then
        ' throws, prvConnector is left Nothing.
        If prvConnector IsNot Nothing Then
            DisconnectMailbox()
        End If
        If useProxy Then
            ' A blank or non-numeric PROXY_PORT falls back to 443. PROXY_PORT=8080 gives portNum
            ' 8080.
            If proxyPort.Trim.Length > 0 AndAlso IsNumeric(proxyPort) Then
                portNum = CInt(proxyPort)
            Else
                portNum = 443
            End If
            prvConnector = New ExchangeConnector(serverUrlStr, domainStr, userStr, pwdStr, emailStr, proxyAddr, portNum)
        Else
            prvConnector = New ExchangeConnector(serverUrlStr, domainStr, userStr, pwdStr, emailStr)
        End If

        ' CONNECTED only means the connector object was constructed; no mailbox call has been made
        ' by this method.
        Return New FunctionProcessResponse(RESULT_OK, "CONNECTED")
    End Function


    ''' <summary>
    ''' Maps INBOX, CONTACTS, CALENDAR, DELETED and DRAFTS, ignoring case and surrounding spaces, to
    ''' the matching Exchange well-known folder.
    ''' </summary>
    Public Function GetWellKnownFolder(ByVal folderName As String) As Microsoft.Exchange.WebServices.Data.WellKnownFolderName
        folderName = folderName.Trim.ToUpper
        Select Case folderName
            Case "INBOX"
                Return WellKnownFolderName.Inbox
            Case "CONTACTS"
                Return WellKnownFolderName.Contacts
            Case "CALENDAR"
                Return WellKnownFolderName.Calendar
            Case "DELETED"
                Return WellKnownFolderName.DeletedItems
            Case "DRAFTS"
                Return WellKnownFolderName.Drafts
            Case Else
                ' Any other name raises an exception whose message is INVALID_FOLDER_NAME rather
                ' than returning a default folder.
                Throw New Exception("INVALID_FOLDER_NAME")
        End Select
    End Function

    ''' <summary>
    ''' Turns a yyyyMMdd integer into a Date at midnight. A number outside 19000101..21001231 gives
    ''' 1 January 1900, and a day that does not exist throws from the Date constructor.
    ''' </summary>
    Private Function GetDateFromNumber(ByVal whatIntDate As Integer) As Date
        Dim year As Integer
        Dim day As Integer
        Dim month As Integer
        ' SaveAppointment, AddAppointment and SaveContact check narrower ranges before calling, so
        ' from them this fallback is never reached and only an impossible day raises an error.
        If whatIntDate < 19000101 OrElse whatIntDate > 21001231 Then
            Return New Date(1900, 1, 1)
        End If
        ' For 20240315: year = 2024, month = (20240315 - 20240000) \ 100 = 3, day = 20240315 -
        ' 20240300 = 15.
        year = whatIntDate \ 10000
        month = (whatIntDate - (year * 10000)) \ 100
        day = whatIntDate - ((year * 10000) + (month * 100))
        Return New Date(year, month, day)
    End Function
#End Region
End Class
