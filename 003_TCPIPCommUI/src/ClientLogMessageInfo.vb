''' <summary>
''' Holds one log entry, raised either inside this process or received from a client, together with
''' the moment this process recorded it. Both constructors take the received time from the local
''' clock and trim the log type and message, so each instance is fixed once built. The
''' three-argument constructor marks the entry as internal, while the six-argument one builds the
''' event time from separate date and time text. Readers use the getters, or GetOutputForTrace for a
''' single-line text form.
''' </summary>
Public Class ClientLogMessageInfo
    Private prvLogDateTime As DateTime
    Private prvRecDateTime As DateTime
    Private prvCliIPAddr As String
    Private prvAppId As String
    Private prvLogType As String
    Private prvLogMsg As String
    Public ReadOnly Property GetOriginalDateTime() As DateTime
        Get
            Return prvLogDateTime
        End Get
    End Property
    Public ReadOnly Property GetReceivedDateTime() As DateTime
        Get
            Return prvRecDateTime
        End Get
    End Property
    Public ReadOnly Property GetClientIPAddress() As String
        Get
            Return prvCliIPAddr
        End Get
    End Property
    Public ReadOnly Property GetApplicationId() As String
        Get
            Return prvAppId
        End Get
    End Property
    Public ReadOnly Property GetLogType() As String
        Get
            Return prvLogType
        End Get
    End Property
    Public ReadOnly Property GetLogMessage() As String
        Get
            Return prvLogMsg
        End Get
    End Property

    Public Sub New(whatODate As DateTime, whatLogType As String, whatLogMsg As String)
        prvLogDateTime = whatODate
        ' The received time is the local clock at construction, not the event time passed in, so
        ' the two can differ.
        prvRecDateTime = Now
        prvCliIPAddr = "Internal"
        prvAppId = "LocalEngine"
        ' Trim is called directly, so a Nothing log type or message throws NullReferenceException.
        prvLogType = whatLogType.Trim
        prvLogMsg = whatLogMsg.Trim
    End Sub
    ''' <summary>
    ''' An entry that a client sent: LOG_DATE is yyyyMMdd and LOG_TIME HHmmss, the layout the engine
    ''' writes dates in. A date or time that cannot be read throws INVALID_LOG_DATE_TIME.
    ''' </summary>
    Public Sub New(whatLogDate As String, whatLogTime As String, whatCliIPAddr As String, whatAppId As String, whatLogType As String, whatLogMsg As String)
        ' The date and time are trimmed and joined before one exact parse, so " 083000" still
        ' counts as six time digits; the invariant culture keeps the result the same on every
        ' machine.
        If Not DateTime.TryParseExact(whatLogDate.Trim & whatLogTime.Trim, "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, prvLogDateTime) Then
            Throw New Exception("INVALID_LOG_DATE_TIME")
        End If
        prvRecDateTime = Now
        ' The address and application id are stored as given, untrimmed, unlike the type and
        ' message.
        prvCliIPAddr = whatCliIPAddr
        prvAppId = whatAppId
        prvLogType = whatLogType.Trim
        prvLogMsg = whatLogMsg.Trim
    End Sub
    ''' <summary>
    ''' Both dates print as dd/MM/yyyy HH:mm:ss, on the 24-hour clock.
    ''' </summary>
    Public Function GetOutputForTrace() As String
        Return "From: " & prvCliIPAddr & "; " & _
            "Event date: " & prvLogDateTime.ToString("dd/MM/yyyy HH:mm:ss") & "; " & _
            "Received date: " & prvRecDateTime.ToString("dd/MM/yyyy HH:mm:ss") & "; " & _
            "App Id: " & prvAppId & "; " & _
            "Log Type: " & prvLogType & "; " & _
            "Message: " & prvLogMsg
    End Function
End Class
