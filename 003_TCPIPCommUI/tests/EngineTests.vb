Imports System.Text.RegularExpressions
Imports Microsoft.Exchange.WebServices.Data
Imports TcpIpComLogic
Imports Xunit

''' <summary>
''' Every function of ExchangeFunctionProcessorEngine, called by a client through a listener with
''' the engine set as the program sets it, against a mailbox of its own in the Exchange stand-in.
''' </summary>
Public Class EngineTests
    Inherits ListenerTest
    ''' <summary>
    ''' A new random path in the service address gives each test a mailbox of its own, so listings
    ''' such as GETCONTACTS see only the test's own items.
    ''' </summary>
    Private prvUrl As String = "https://mail.club.test/" & Guid.NewGuid().ToString("N") & "/EWS/Exchange.asmx"

    Public Sub New()
        FunctionsProcessor.GetInstance().ProcessorEngine = New ExchangeFunctionProcessorEngine
        ' Every test starts connected; a successful connect answers with the body CONNECTED.
        Assert.Equal("CONNECTED", Send("CONNECTTOMAILBOX", "EXCHANGE_URL", prvUrl, "DOMAIN", "club", "USER", "smgr", "PWD", "secret", "EMAIL", "smgr@club.test"))
    End Sub

    Private Function Send(ByVal whatName As String, ParamArray nameValuePairs() As String) As String
        ' CallFunction already checks CALL_OK; a failed call's body comes back wrapped in ERROR
        ' tags rather than as an exception.
        Return prvClient.CallFunction(whatName, nameValuePairs)
    End Function

    Private Shared Function Value(ByVal whatReply As String, ByVal whatName As String) As String
        ' The capture is non-greedy, so it stops at the first closing VALUE tag. A missing name
        ' gives Nothing rather than an empty string, so a test can tell an absent value from an
        ' empty one.
        Dim m As Match = Regex.Match(whatReply, "<RESULTPARAM><NAME>" & whatName & "</NAME><VALUE>(.*?)</VALUE></RESULTPARAM>")
        Return If(m.Success, m.Groups(1).Value, Nothing)
    End Function

    ''' <summary>
    ''' The values of the numbered tags whatPrefix0, whatPrefix1 and so on.
    ''' </summary>
    Private Shared Function Values(ByVal whatReply As String, ByVal whatPrefix As String) As String()
        ' The values come in the order they appear in the reply.
        Return (From m As Match In Regex.Matches(whatReply, "<NAME>" & whatPrefix & "\d+</NAME><VALUE>(.*?)</VALUE>") Select m.Groups(1).Value).ToArray
    End Function

    ''' <summary>
    ''' An appointment in the calendar Club on 15 January 2030 at 09:30 for 90 minutes.
    ''' </summary>
    Private Function AddAppointment(ByVal whatPccId As String, ParamArray more() As String) As String
        ' START_TIME is in minutes after midnight: 570 = 9 × 60 + 30, which reads back as
        ' 09:30:00. DURATION is in minutes.
        Dim pairs As New List(Of String) From {"PC_CADDIE_ID", whatPccId, "CALENDAR", "Club", "LOCATION", "Court 1", "START_DATE", "20300115", "START_TIME", "570", "DURATION", "90"}
        ' Extra name and value pairs are appended after the defaults; a repeated name is sent
        ' twice.
        pairs.AddRange(more)
        Return Value(Send("ADDAPOINTMENT", pairs.ToArray), "AppointmentId")
    End Function

    ''' <summary>
    ''' An appointment that the mailbox's user makes in the calendar Club, not through the program:
    ''' it carries no PC_CADDIE_ID.
    ''' </summary>
    Private Function AddUsersAppointment(ByVal whatStart As DateTime) As String
        ' The item is made through the Exchange Web Services library with the same credentials the
        ' tests connect with, bypassing the listener.
        Dim service As New ExchangeService(ExchangeVersion.Exchange2007_SP1)
        service.Url = New Uri(prvUrl)
        service.Credentials = New Net.NetworkCredential("smgr", "secret", "club")
        ' The Club calendar is looked up by display name under the mailbox's calendar folder, and
        ' the first match is taken.
        Dim club As FindFoldersResults = service.FindFolders(WellKnownFolderName.Calendar, New SearchFilter.IsEqualTo(FolderSchema.DisplayName, "Club"), New FolderView(1))
        Dim app As New Appointment(service)
        app.Subject = "Lesson"
        app.Body = New MessageBody(BodyType.Text, "with the pro")
        app.Location = "Range"
        app.Start = whatStart
        app.[End] = whatStart.AddHours(1)
        ' SendToNone saves the appointment without sending invitations; the item gets no tag of
        ' the program's own.
        app.Save(club.Folders(0).Id, SendInvitationsMode.SendToNone)
        Return app.Id.UniqueId
    End Function

    <Fact>
    Public Sub DisconnectAndConnectAgainKeepsTheMailbox()
        ' The contact's item id is kept so it can be read again after reconnecting.
        Dim id As String = Value(Send("ADDCONTACT", "SURNAME", "Kaymer"), "ContactId")
        Assert.Equal("DISCONNECTED", Send("DISCONNECTMAILBOX"))
        ' Once disconnected, calls are refused with NOT_CONNECTED_TO_MAILBOX.
        Assert.Equal("<ERROR>NOT_CONNECTED_TO_MAILBOX</ERROR>", Send("GETCONTACT", "CONTACTID", id))
        Assert.Equal("CONNECTED", Send("CONNECTTOMAILBOX", "EXCHANGE_URL", prvUrl, "USER", "smgr", "PWD", "other", "EMAIL", "smgr@club.test"))
        ' After connecting again, the item id from before still finds the contact.
        Assert.Equal("Kaymer", Value(Send("GETCONTACT", "CONTACTID", id), "SURNAME"))
    End Sub

    <Fact>
    Public Sub ContactsAreAddedFoundAndListed()
        ' The mark is set one second back so that contacts made right after it count as later; its
        ' format is yyyyMMdd:HHmmss.
        Dim before As String = Now.AddSeconds(-1).ToString("yyyyMMdd:HHmmss")
        Dim tagged As String = Value(Send("ADDCONTACT", "PC_CADDIE_ID", "P1", "GIVEN_NAME", "Bernhard", "SURNAME", "Langer", "BIRTHDAY", "19570827",
                                          "HOME_STREET", "Main St 1", "MAIL_1", "bl@club.test", "MOBILE_PHONE", "0170 1"), "ContactId")
        Dim untagged As String = Value(Send("ADDCONTACT", "SURNAME", "Cejka"), "ContactId")

        Dim reply As String = Send("GETCONTACT", "CONTACTID", tagged)
        Assert.Equal("TRUE", Value(reply, "CONTACT_FOUND"))
        Assert.Equal({"Bernhard", "Langer", "19570827", "Main St 1", "bl@club.test", "0170 1", "P1"},
                     {Value(reply, "GIVEN_NAME"), Value(reply, "SURNAME"), Value(reply, "BIRTHDAY"), Value(reply, "HOME_STREET"),
                      Value(reply, "MAIL_1"), Value(reply, "MOBILE_PHONE"), Value(reply, "PC_CADDIE_ID")})
        ' Reading by the tag id gives exactly the same reply as reading by the item id.
        Assert.Equal(reply, Send("GETCONTACT", "PC_CADDIE_ID", "P1"))
        ' An unknown tag id is answered with CONTACT_FOUND FALSE, not an error.
        Assert.Equal("FALSE", Value(Send("GETCONTACT", "PC_CADDIE_ID", "P9"), "CONTACT_FOUND"))

        ' With no filter, both contacts are listed, in the order they were added.
        Assert.Equal({tagged, untagged}, Values(Send("GETCONTACTS"), "ITEM"))
        ' The filter value is matched regardless of case: "set" keeps the tagged contact, "UNSET"
        ' the untagged one.
        Assert.Equal({tagged}, Values(Send("GETCONTACTS", "PC_CADDIE_ID", "set"), "ITEM"))
        Assert.Equal({untagged}, Values(Send("GETCONTACTS", "PC_CADDIE_ID", "UNSET"), "ITEM"))
        Assert.Equal({tagged, untagged}, Values(Send("GETCONTACTS", "AFTER_DATE", before), "ITEM"))
        ' A mark one minute ahead matches nothing.
        Assert.Empty(Values(Send("GETCONTACTS", "AFTER_DATE", Now.AddMinutes(1).ToString("yyyyMMdd:HHmmss")), "ITEM"))
    End Sub

    <Fact>
    Public Sub SavedContactIsReportedAsChanged()
        Send("ADDCONTACT", "PC_CADDIE_ID", "P2", "GIVEN_NAME", "Martin", "SURNAME", "Kaymer")
        Send("ADDCONTACT", "PC_CADDIE_ID", "P3", "SURNAME", "Siem")
        ' An empty SYNC_STATE gives the current state, which already covers the two adds.
        Dim state As String = Value(Send("CHANGEDCONTACTIDS", "SYNC_STATE", ""), "SYNC_STATE")

        ' SAVECONTACT finds the contact by PC_CADDIE_ID_IN and changes only the fields sent; the
        ' given name stays.
        Assert.Equal("TRUE", Value(Send("SAVECONTACT", "PC_CADDIE_ID_IN", "P2", "SURNAME", "Kaymer-Berg", "HOME_TOWN", "Mettmann"), "SAVED"))
        Dim reply As String = Send("GETCONTACT", "PC_CADDIE_ID", "P2")
        Assert.Equal({"Martin", "Kaymer-Berg", "Mettmann"}, {Value(reply, "GIVEN_NAME"), Value(reply, "SURNAME"), Value(reply, "HOME_TOWN")})

        reply = Send("CHANGEDCONTACTIDS", "SYNC_STATE", state)
        ' Changed contacts are reported by their tag id, not their item id.
        Assert.Equal({"P2"}, Values(reply, "CONTACT"))
        ' The state returned by the previous call leaves nothing to report.
        Assert.Empty(Values(Send("CHANGEDCONTACTIDS", "SYNC_STATE", Value(reply, "SYNC_STATE")), "CONTACT"))
        Assert.Equal("<ERROR>CONTACT_NOT_FOUND</ERROR>", Send("SAVECONTACT", "PC_CADDIE_ID_IN", "P9", "SURNAME", "Siem"))

        ' A contact made without an id gets its PC_CADDIE_ID alone.
        Dim eve As String = Value(Send("ADDCONTACT", "GIVEN_NAME", "Eve"), "ContactId")
        ' A contact without a tag can be found by CONTACTID, and saving gives it the tag.
        Assert.Equal("TRUE", Value(Send("SAVECONTACT", "CONTACTID", eve, "PC_CADDIE_ID", "P300"), "SAVED"))
        Assert.Equal("P300", Value(Send("GETCONTACT", "CONTACTID", eve), "PC_CADDIE_ID"))
    End Sub

    <Fact>
    Public Sub DeleteItemMovesToDeletedItemsOrDeletesHard()
        Dim contact As String = Value(Send("ADDCONTACT", "PC_CADDIE_ID", "P4", "SURNAME", "Otto"), "ContactId")
        Dim app As String = AddAppointment("A4")

        ' The item type is accepted in lower case. A delete that is not hard answers with an empty
        ' body.
        Assert.Equal("", Send("DELETEITEM", "ITEM_TYPE", "c", "PC_CADDIE_ID", "P4"))
        Assert.Equal("FALSE", Value(Send("GETCONTACT", "PC_CADDIE_ID", "P4"), "CONTACT_FOUND"))
        ' The deleted contact is no longer found by its tag, but its item id still reads it.
        Assert.Equal("Otto", Value(Send("GETCONTACT", "CONTACTID", contact), "SURNAME"))

        ' With HARD_DELETE the item is gone, so reading it by id fails.
        Assert.Equal("", Send("DELETEITEM", "ITEM_ID", app, "HARD_DELETE", "TRUE"))
        Assert.StartsWith("<ERROR>", Send("GETAPPOINTMENT", "APPOINTMENTID", app))
        ' A delete with nothing left to find answers ITEM_NOT_FOUND.
        Assert.Equal("<ERROR>ITEM_NOT_FOUND</ERROR>", Send("DELETEITEM", "ITEM_TYPE", "A", "PC_CADDIE_ID", "A4"))
    End Sub

    <Fact>
    Public Sub AddedAppointmentIsFoundByIdAndInItsCalendar()
        Dim id As String = AddAppointment("A1", "CATEGORY", "Red", "SUBJECT", "Tee time", "BODY", "Four players", "ATTENDEES", "a@club.test;b@club.test",
                                          "FREE_BUSY", "2", "IMPORTANCE", "2", "SENSITIVITY", "1", "REMINDER_DUE_BY", "-15")
        Dim reply As String = Send("GETAPPOINTMENT", "APPOINTMENTID", id)
        ' The reply's fields come in this fixed order. REMINDER_DUE_BY comes back as 15 for the
        ' -15 sent, and ATTENDEES is not part of the reply.
        Assert.Equal("<RESULTPARAM><NAME>APPOINTMENT_FOUND</NAME><VALUE>TRUE</VALUE></RESULTPARAM>" &
                     "<RESULTPARAM><NAME>APPOINTMENTID</NAME><VALUE>" & id & "</VALUE></RESULTPARAM>" &
                     "<RESULTPARAM><NAME>FOLDER</NAME><VALUE>Club</VALUE></RESULTPARAM>" &
                     "<RESULTPARAM><NAME>SUBJECT</NAME><VALUE>Tee time</VALUE></RESULTPARAM>" &
                     "<RESULTPARAM><NAME>BODY</NAME><VALUE>Four players</VALUE></RESULTPARAM>" &
                     "<RESULTPARAM><NAME>LOCALTION</NAME><VALUE>Court 1</VALUE></RESULTPARAM>" &
                     "<RESULTPARAM><NAME>START_DATE</NAME><VALUE>20300115:093000</VALUE></RESULTPARAM>" &
                     "<RESULTPARAM><NAME>DURATION</NAME><VALUE>90</VALUE></RESULTPARAM>" &
                     "<RESULTPARAM><NAME>CATEGORY</NAME><VALUE>Red</VALUE></RESULTPARAM>" &
                     "<RESULTPARAM><NAME>FREE_BUSY</NAME><VALUE>2</VALUE></RESULTPARAM>" &
                     "<RESULTPARAM><NAME>IMPORTANCE</NAME><VALUE>2</VALUE></RESULTPARAM>" &
                     "<RESULTPARAM><NAME>SENSITIVITY</NAME><VALUE>1</VALUE></RESULTPARAM>" &
                     "<RESULTPARAM><NAME>REMINDER_DUE_BY</NAME><VALUE>15</VALUE></RESULTPARAM>" &
                     "<RESULTPARAM><NAME>PC_CADDIE_ID</NAME><VALUE>A1</VALUE></RESULTPARAM>", reply)
        ' The calendar name and tag id give the same reply as the item id.
        Assert.Equal(reply, Send("GETAPPOINTMENT", "CALENDAR_NAME", "Club", "PC_CADDIE_ID_IN", "A1"))
        Assert.Equal("FALSE", Value(Send("GETAPPOINTMENT", "CALENDAR_NAME", "Club", "PC_CADDIE_ID_IN", "A9"), "APPOINTMENT_FOUND"))
        ' Searching the wrong calendar reports FALSE rather than an error.
        Assert.Equal("FALSE", Value(Send("GETAPPOINTMENT", "CALENDAR_NAME", "Range", "PC_CADDIE_ID_IN", "A1"), "APPOINTMENT_FOUND"))
    End Sub

    <Fact>
    Public Sub SaveAppointmentChangesOnlyTheFieldsSent()
        AddAppointment("A2", "SUBJECT", "Tee time")
        ' 600 minutes is 10:00. Duration, location and the other fields not sent stay as they
        ' were.
        Assert.Equal("TRUE", Value(Send("SAVEAPPOINTMENT", "PC_CADDIE_ID_IN", "A2", "START_TIME", "600", "SUBJECT", "Shotgun start"), "SAVED"))
        Dim reply As String = Send("GETAPPOINTMENT", "CALENDAR_NAME", "Club", "PC_CADDIE_ID_IN", "A2")
        Assert.Equal({"20300115:100000", "90", "Shotgun start", "Court 1"},
                     {Value(reply, "START_DATE"), Value(reply, "DURATION"), Value(reply, "SUBJECT"), Value(reply, "LOCALTION")})

        ' A new date alone keeps the 10:00 start already saved.
        Send("SAVEAPPOINTMENT", "PC_CADDIE_ID_IN", "A2", "START_DATE", "20300201", "DURATION", "30")
        reply = Send("GETAPPOINTMENT", "CALENDAR_NAME", "Club", "PC_CADDIE_ID_IN", "A2")
        Assert.Equal({"20300201:100000", "30"}, {Value(reply, "START_DATE"), Value(reply, "DURATION")})
        ' An unknown tag is an error here, unlike GETAPPOINTMENT.
        Assert.Equal("<ERROR>APPOINTMENT_NOT_FOUND</ERROR>", Send("SAVEAPPOINTMENT", "PC_CADDIE_ID_IN", "A9", "SUBJECT", "Tee time"))
    End Sub

    <Fact>
    Public Sub OverwriteAppointmentDateChangesTheTimesOnce()
        Dim id As String = AddAppointment("A3")
        ' 480 minutes is 08:00.
        Dim newTimes() As String = {"APPOINTMENTID", id, "START_DATE", "20300116", "START_TIME", "480", "DURATION", "60"}
        Assert.Equal("TRUE", Value(Send("OVERWRITEAPPOINTMENTDATE", newTimes), "CHANGED"))
        ' Sending the same times again changes nothing, so CHANGED is FALSE.
        Assert.Equal("FALSE", Value(Send("OVERWRITEAPPOINTMENTDATE", newTimes), "CHANGED"))
        Dim reply As String = Send("GETAPPOINTMENT", "APPOINTMENTID", id)
        Assert.Equal({"20300116:080000", "60"}, {Value(reply, "START_DATE"), Value(reply, "DURATION")})
    End Sub

    <Fact>
    Public Sub AppointmentIdMatchTagsTheAppointment()
        Dim id As String = AddAppointment("A5")
        ' The match answers with an empty body and replaces the appointment's tag.
        Assert.Equal("", Send("APPOINTMENTIDMATCH", "EXCHANGE_ID", id, "PCC_ID", "B7"))
        Assert.Equal("B7", Value(Send("GETAPPOINTMENT", "APPOINTMENTID", id), "PC_CADDIE_ID"))
    End Sub

    <Fact>
    Public Sub AppointmentsFromCalendarListsTheUsersComingAppointments()
        AddAppointment("A6")
        ' The user's own appointments are one hour long, so their duration reads back as 60.
        Dim coming As String = AddUsersAppointment(New DateTime(2030, 3, 1, 14, 0, 0))
        AddUsersAppointment(Now.AddDays(-2))
        ' Only the user's coming appointment is listed. The program's tagged one and the user's
        ' past one are left out, and each entry's fields are joined by "@#".
        Assert.Equal({coming & "@#20300301:140000@#60@#Lesson@#with the pro@#Range@#Green Category@#False@#0@#0@#0@#0"},
                     Values(Send("APPOINTMENTSFROMCALENDAR", "CALENDAR_NAME", "Club"), "APPID_"))
    End Sub

    <Fact>
    Public Sub NewAppointmentsFromCalendarReportsTheUsersNewAppointments()
        AddAppointment("A7")
        ' More items than one batch of changes (512): the state still covers every one.
        For i As Integer = 1 To 512
            ' Each appointment starts one hour after the previous one.
            AddUsersAppointment(New DateTime(2030, 4, 1).AddHours(i))
        Next
        ' The state is taken after all 512, so none of them count as new.
        Dim state As String = Value(Send("SYNCSTATEFORCALENDAR", "CALENDAR", "Club"), "SYNC_STATE")
        AddAppointment("A8")
        Dim users As String = AddUsersAppointment(New DateTime(2030, 3, 2, 8, 0, 0))

        Dim reply As String = Send("NEWAPPOINTMENTSFROMCALENDAR", "CALENDAR_NAME", "Club", "SYNC_STATE", state)
        ' Only the user's appointment made after the state is reported; the tagged one added since
        ' is not.
        Assert.Equal({users & "@#20300302:080000@#60@#Lesson@#with the pro@#Range@#Green@#FALSE@#0@#0@#0@#0"}, Values(reply, "APPID_"))
        Assert.Empty(Values(Send("NEWAPPOINTMENTSFROMCALENDAR", "CALENDAR_NAME", "Club", "SYNC_STATE", Value(reply, "SYNC_STATE")), "APPID_"))

        ' Read-only: what would be reported is deleted from the mailbox instead.
        Assert.Empty(Values(Send("NEWAPPOINTMENTSFROMCALENDAR", "CALENDAR_NAME", "Club", "SYNC_STATE", state, "READ_ONLY", "true"), "APPID_"))
        ' The user's appointment is the one that read-only mode removed.
        Assert.StartsWith("<ERROR>", Send("GETAPPOINTMENT", "APPOINTMENTID", users))
    End Sub

    <Fact>
    Public Sub ChangedAndDeletedAppointmentIdsSinceASyncState()
        AddAppointment("C1")
        Dim gone As String = AddAppointment("C2")
        Dim state As String = Value(Send("SYNCSTATEFORCALENDAR", "CALENDAR", "Club"), "SYNC_STATE")
        ' One appointment is changed and the other deleted after the state was taken.
        Send("SAVEAPPOINTMENT", "PC_CADDIE_ID_IN", "C1", "SUBJECT", "Moved")
        Send("DELETEITEM", "ITEM_TYPE", "A", "ITEM_ID", gone)

        Dim changed As String = Send("CHANGEDAPPOINTMENTIDS", "CALENDAR", "Club", "SYNC_STATE", state)
        ' Changed appointments are reported by their tag id.
        Assert.Equal({"C1"}, Values(changed, "APPOINTMENT"))
        Assert.Empty(Values(Send("CHANGEDAPPOINTMENTIDS", "CALENDAR", "Club", "SYNC_STATE", Value(changed, "SYNC_STATE")), "APPOINTMENT"))
        ' Deleted ones are reported by their item id, which is what DELETEITEM was given.
        Assert.Equal({gone}, Values(Send("DELETEDAPPOINTMENTIDS", "CALENDAR", "Club", "SYNC_STATE", state), "APPOINTMENT"))
    End Sub

    <Fact>
    Public Sub LogMessageReachesTheLogHandler()
        Dim arrived As ClientLogMessageInfo = Nothing
        ' The handler is kept in a variable so that Finally can remove it from the shared log
        ' handler, where it would otherwise stay for later tests.
        Dim handler As LogsHandlerEngine.LogMessageArrivedEventHandler = Sub(msg) arrived = msg
        AddHandler LogsHandlerEngine.GetInstance.LogMessageArrived, handler
        Try
            Assert.Equal("OK", Value(Send("LOGMESSAGE", "APP_ID", "pos2", "LOG_DATE", "20261214", "LOG_TIME", "235959", "LOG_TYPE", "WARN", "LOG_MSG", "paper low"), "LOG_SENT"))
            ' Polls up to 100 × 50 ms = 5 s, since the event may come after the reply.
            For i As Integer = 1 To 100
                If arrived IsNot Nothing Then Exit For
                Threading.Thread.Sleep(50)
            Next
            ' LOG_DATE and LOG_TIME are shown as dd/MM/yyyy HH:mm:ss, after the client's address
            ' and before the received time, app id, type and message.
            Assert.Equal("From: 127.0.0.1; Event date: 14/12/2026 23:59:59; Received date: " & arrived.GetReceivedDateTime.ToString("dd/MM/yyyy HH:mm:ss") &
                         "; App Id: pos2; Log Type: WARN; Message: paper low", arrived.GetOutputForTrace)
            ' A LOG_TIME that cannot be read is refused with INVALID_LOG_DATE_TIME.
            Assert.Equal("<ERROR>INVALID_LOG_DATE_TIME</ERROR>", Send("LOGMESSAGE", "APP_ID", "pos2", "LOG_DATE", "20261214", "LOG_TIME", "24:00", "LOG_MSG", "paper low"))
        Finally
            RemoveHandler LogsHandlerEngine.GetInstance.LogMessageArrived, handler
        End Try
    End Sub

    <Fact>
    Public Sub UnknownFunctionIsNotFound()
        Assert.Equal("<ERROR>ERR_FUNCTION_NOT_FOUND</ERROR>", Send("SENDINVOICE"))
    End Sub

    <Fact>
    Public Sub FunctionsRefuseMissingOrInvalidParameters()
        Dim appointment() As String = {"PC_CADDIE_ID", "E1", "LOCATION", "Court 1", "START_TIME", "570", "DURATION", "90"}
        ' The date is checked first: a missing date and an impossible day get different errors.
        Assert.Equal("<ERROR>MISSING_APPOINTMENT_DATE</ERROR>", Send("ADDAPOINTMENT", appointment))
        Assert.Equal("<ERROR>INVALID_APPOINTMENT_DATE</ERROR>", Send("ADDAPOINTMENT", appointment.Concat({"START_DATE", "20300230"}).ToArray))
        ' A START_DATE too short to be a date counts as missing.
        Assert.Equal("<ERROR>MISSING_APPOINTMENT_DATE</ERROR>", Send("SAVEAPPOINTMENT", "PC_CADDIE_ID_IN", "E1", "START_DATE", "2030"))
        ' Without LOG_MSG the call is refused with MISSING_PARAMETERS.
        Assert.Equal("<ERROR>MISSING_PARAMETERS</ERROR>", Send("LOGMESSAGE", "APP_ID", "pos2", "LOG_DATE", "20261214", "LOG_TIME", "235959"))
        Assert.Equal("<ERROR>CALENDAR_NAME_NOT_SET</ERROR>", Send("SYNCSTATEFORCALENDAR"))
        Assert.Equal("<ERROR>CALENDAR_NAME_NOT_SET</ERROR>", Send("DELETEDAPPOINTMENTIDS", "SYNC_STATE", ""))

        Send("DISCONNECTMAILBOX")
        For Each name As String In {"ADDCONTACT", "SAVEAPPOINTMENT", "CHANGEDCONTACTIDS", "DELETEITEM", "GETAPPOINTMENT", "APPOINTMENTSFROMCALENDAR",
                                    "NEWAPPOINTMENTSFROMCALENDAR", "APPOINTMENTIDMATCH", "OVERWRITEAPPOINTMENTDATE"}
            ' Each function is refused without any parameters, so the mailbox check comes before
            ' the parameter checks.
            Assert.Equal("<ERROR>NOT_CONNECTED_TO_MAILBOX</ERROR>", Send(name))
        Next
    End Sub
End Class

''' <summary>
''' FakeFunctionProcessorEngine answers every call with its name and parameters.
''' </summary>
Public Class FakeFunctionProcessorEngineTests
    Inherits ListenerTest

    Public Sub New()
        ' The engine belongs to the shared processor, so each test class sets its own before
        ' calling.
        FunctionsProcessor.GetInstance().ProcessorEngine = New FakeFunctionProcessorEngine
    End Sub

    <Fact>
    Public Sub RepliesWithNameAndParameters()
        ' Two spaces follow "Parameters:", and each parameter adds " Name: … Value: …".
        Assert.Equal("Function name: PING Parameters:  Name: A Value: 1 Name: B Value: two", prvClient.CallFunction("PING", "A", "1", "B", "two"))
    End Sub

    <Fact>
    Public Sub LongCallAndReplyTravelInFragments()
        ' 20000 characters plus the tags makes CallFunction send three fragments of at most 8000
        ' characters, and the reply comes back in fragments too.
        Dim text As New String("x"c, 20000)
        Assert.Equal("Function name: ECHO Parameters:  Name: TEXT Value: " & text, prvClient.CallFunction("ECHO", "TEXT", text))
    End Sub
End Class
