' Connects to one Exchange Web Services endpoint with fixed credentials and uses that single
' service object to read, create, change and delete contacts and appointments. Items are linked to
' an outside id through a string extended property named PC_CADDIE_ID in a fixed property set.
' Appointments tagged by AddGaltaFenIdToAppointment also keep their own Exchange id in a second
' property, so a later copy of them can be recognised. Lookups take either an Exchange item id,
' which is bound directly, or the outside id, which is found with restriction filters in the
' Contacts or Calendar folders. Calendar sync runs in steps: GetSyncStateForCalendar produces a
' starting state, and each sync method takes the previous state and returns the next one through a
' ByRef argument, which the caller must store.
#Region " Imports "

Imports System.Collections.Generic
Imports Microsoft.Exchange.WebServices
Imports Microsoft.Exchange.WebServices.Autodiscover
Imports Microsoft.Exchange.WebServices.Data
Imports System
Imports System.Linq
Imports System.Net
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms
Imports TcpIpComLogic
#End Region

Public Class ExchangeConnector

#Region " members "

  ''' <summary>
  ''' Property set GUID of the PC_CADDIE_ID property; GetGALTAFENIdPropDef and
  ''' GetPC_CADDIE_ID_PropGuid both parse it, so changing it makes every item tagged before the
  ''' change invisible to the Exists and IsEqualTo filters below.
  ''' </summary>
  Private prvPropGuid As String = "42d64e0a-df68-4c8d-8fca-b2860e96a36a"
  ''' <summary>
  ''' Property set GUID of the ORIGINAL_EXCHANGE_ID property, read through
  ''' GetOriginalExchangeIdPropGuid by GetOriginalExchangeIdPropDef.
  ''' </summary>
  Private prvOriginalExchIdGuid As String = "d35488fb-0cfa-4486-bb1c-444212455531"
  ''' <summary>
  ''' One service object shared by every method; the constructor sets its URL and credentials, and
  ''' the proxy constructor adds a web proxy, so it must be fully built before any call goes out.
  ''' </summary>
  Private prvService As ExchangeService = New ExchangeService(ExchangeVersion.Exchange2007_SP1)
  Private prvSrvURL As String
  Private prvUser As String
  Private prvPwd As String
  Private prvDomain As String
  Private prvMailbox As String
  Private prvUseWebProxy As Boolean
  Private prvWebProxy As String
  Private prvWebProxyPort As Integer

#End Region ' members

#Region " props "
  ''' <summary>
  ''' Parses the GUID string again on each call, so callers get a new Guid value equal to the
  ''' property set used for ORIGINAL_EXCHANGE_ID.
  ''' </summary>
  Public Function GetOriginalExchangeIdPropGuid() As System.Guid
    Return New System.Guid(prvOriginalExchIdGuid)
  End Function

  ''' <summary>
  ''' Returns the same set GUID that GetGALTAFENIdPropDef uses, letting other code build matching
  ''' property definitions.
  ''' </summary>
  Public Function GetPC_CADDIE_ID_PropGuid() As System.Guid
    Return New System.Guid(prvPropGuid)
  End Function

  ''' <summary>
  ''' Returns the trimmed URL kept by the constructor, not the text as passed in.
  ''' </summary>
  ReadOnly Property GetServerURL As String
    Get
      Return (prvSrvURL)
    End Get
  End Property
  ReadOnly Property GetEmail As String
    Get
      Return (prvMailbox)
    End Get
  End Property
  ReadOnly Property GetUser As String
    Get
      Return (prvUser)
    End Get
  End Property

#End Region ' props

  ''' <summary>
  ''' Keeps trimmed copies of URL, domain, user and mailbox for the read-only properties, and keeps
  ''' the password untouched because spaces in it may be meaningful.
  ''' </summary>
  Public Sub New(ByVal whatExchangeURL As String, ByVal whatDomain As String, ByVal whatUserName As String, ByVal whatPwd As String, whatMailbox As String)

    prvSrvURL = whatExchangeURL.Trim()
    prvDomain = whatDomain.Trim()
    prvUser = whatUserName.Trim()
    prvPwd = whatPwd
    prvMailbox = whatMailbox.Trim()

    ' New Uri throws when the trimmed text is not an absolute URI, so a bad URL fails here rather
    ' than on the first request.
    prvService.Url = New Uri(prvSrvURL)
    ' Switching off default credentials makes the service authenticate with the NetworkCredential
    ' below instead of the Windows identity of the running process.
    prvService.UseDefaultCredentials = False
    prvService.Credentials = New Net.NetworkCredential(whatUserName, whatPwd, whatDomain)
    prvUseWebProxy = False
    prvWebProxy = ""
    prvWebProxyPort = 0

  End Sub

  ''' <summary>
  ''' Runs the plain constructor first so URL and credentials are in place, then routes every
  ''' request of the shared service through the given proxy host and port.
  ''' </summary>
  Public Sub New(ByVal whatExchangeURL As String, ByVal whatDomain As String, ByVal whatUserName As String, ByVal whatPwd As String, whatMailbox As String, whatProxy As String, whatProxyPort As Integer)
    Me.New(whatExchangeURL, whatDomain, whatUserName, whatPwd, whatMailbox)
    prvUseWebProxy = True
    prvWebProxy = whatProxy
    prvService.WebProxy = New WebProxy(whatProxy, whatProxyPort)
  End Sub

  ''' <summary>
  ''' Reads the chosen well-known folder of the mailbox in prvMailbox rather than the signed-in
  ''' user's own, because the FolderId carries that Mailbox.
  ''' </summary>
  Public Function GetAllItemsFromFolder(whatFolder As WellKnownFolderName) As Item()
    '==============================
    Dim userMailbox As New Mailbox(prvMailbox)
    ' A single FindItems page of at most 999 items is requested and no further pages are fetched,
    ' so items beyond the first 999 are not returned.
    Dim view As New ItemView(999)
    Dim userInbox As New FolderId(whatFolder, userMailbox)
    Dim results As FindItemsResults(Of Item) = Nothing
    Dim result As Item
    Dim oof As OofSettings
    Dim l As New List(Of Item)

    oof = prvService.GetUserOofSettings(prvMailbox)
    ' The results are copied into a list and then an array, so the caller gets a plain array
    ' detached from the results object.
    results = prvService.FindItems(userInbox, view)

    ' loop through the dictionary and get type for each item
    For Each result In results
      l.Add(result)
    Next
    Return (l.ToArray)
  End Function

  ''' <summary>
  ''' Searches the signed-in user's own folder, since no mailbox is given, and returns the first 100
  ''' items created or modified strictly after afterDate.
  ''' </summary>
  Public Function GetAllItemsFromFolder(whatFolder As WellKnownFolderName, afterDate As DateTime) As Item()
    '==============================
    Dim view As New ItemView(100)
    Dim sfCollection As SearchFilter.SearchFilterCollection
    Dim results As FindItemsResults(Of Item) = Nothing
    Dim result As Item
    Dim l As New List(Of Item)

    ' Shallow traversal looks only at items placed directly in the folder, not in its subfolders.
    view.Traversal = ItemTraversal.Shallow

    ' Or joins the two date tests: an item created in February but changed on 5 March passes for
    ' an afterDate of 1 March through the LastModifiedTime test alone.
    sfCollection = New SearchFilter.SearchFilterCollection(LogicalOperator.Or)
    sfCollection.Add(New SearchFilter.IsGreaterThan(ItemSchema.DateTimeCreated, afterDate))
    sfCollection.Add(New SearchFilter.IsGreaterThan(ItemSchema.LastModifiedTime, afterDate))

    results = prvService.FindItems(whatFolder, sfCollection, view)
    ' loop through the dictionary and get type for each item
    For Each result In results
      l.Add(result)
    Next
    Return (l.ToArray)
  End Function

  ''' <summary>
  ''' Builds an And filter from up to three optional parts: a blank or Nothing itemClass adds no
  ''' class test, a missing afterDate adds no date test, and ownIdType adds a presence or absence
  ''' test on the id property only for PropertySet or PropertyUnset.
  ''' </summary>
  Public Function GetAllItemsFromFolder(whatFolder As WellKnownFolderName, afterDate As Nullable(Of DateTime), itemClass As String, ownIdType As PC_CADDIE_ID_USAGETYPE) As Item()
    Dim view As New ItemView(100)
    Dim OwnExtendedPropDef As ExtendedPropertyDefinition
    Dim sfMainCollection As New SearchFilter.SearchFilterCollection(LogicalOperator.And)
    Dim sfItemClassCollection As SearchFilter.SearchFilterCollection
    Dim sfAfterDateCollection As New SearchFilter.SearchFilterCollection(LogicalOperator.Or)
    Dim itemClassSearchFilter As SearchFilter
    Dim results As FindItemsResults(Of Item) = Nothing
    Dim result As Item
    Dim l As New List(Of Item)

    view.Traversal = ItemTraversal.Shallow
    OwnExtendedPropDef = GetGALTAFENIdPropDef()
    ' Asking for the id property alongside the first-class properties lets callers read
    ' PC_CADDIE_ID from the returned items without binding each one again.
    view.PropertySet = New PropertySet(BasePropertySet.FirstClassProperties)
    view.PropertySet.Add(OwnExtendedPropDef)

    If itemClass Is Nothing Then
      itemClass = ""
    End If
    itemClass = itemClass.Trim
    If itemClass.Length > 0 Then
      ' The class test must match ItemClass exactly, so a value such as IPM.Appointment does not
      ' also match longer derived class names.
      sfItemClassCollection = New SearchFilter.SearchFilterCollection(LogicalOperator.And)
      sfItemClassCollection.Add(New SearchFilter.IsEqualTo(ItemSchema.ItemClass, itemClass))
      sfMainCollection.Add(sfItemClassCollection)
    End If

    If afterDate.HasValue Then
      sfAfterDateCollection.Add(New SearchFilter.IsGreaterThan(ItemSchema.DateTimeCreated, afterDate.Value))
      sfAfterDateCollection.Add(New SearchFilter.IsGreaterThan(ItemSchema.LastModifiedTime, afterDate.Value))
      sfMainCollection.Add(sfAfterDateCollection)
    End If

    ' Any other ownIdType value adds no test on the id property, so tagged and untagged items are
    ' both returned.
    If ownIdType = PC_CADDIE_ID_USAGETYPE.PropertySet Then
      itemClassSearchFilter = New SearchFilter.Exists(OwnExtendedPropDef)
      sfMainCollection.Add(itemClassSearchFilter)
    ElseIf ownIdType = PC_CADDIE_ID_USAGETYPE.PropertyUnset Then
      itemClassSearchFilter = New SearchFilter.Not(New SearchFilter.Exists(OwnExtendedPropDef))
      sfMainCollection.Add(itemClassSearchFilter)
    End If

    ' When no part was added, the collection is empty and the unfiltered FindItems overload is
    ' called instead of sending an empty And.
    If sfMainCollection.Count > 0 Then
      results = prvService.FindItems(whatFolder, sfMainCollection, view)
    Else
      results = prvService.FindItems(whatFolder, view)
    End If

    ' loop through the dictionary and get type for each item
    For Each result In results
      l.Add(result)
    Next
    Return (l.ToArray)
  End Function

  ''' <summary>
  ''' An Exchange id takes priority; the outside id is used only when the Exchange id is blank, and
  ''' both blank returns Nothing without any server call.
  ''' </summary>
  Public Function GetItem(whatId As String, whatGALTAFENId As String) As Item
    Dim sfc As SearchFilter.SearchFilterCollection
    Dim iid As ItemId
    Dim retItem As Item
    Dim view As ItemView
    Dim sfIDExists As SearchFilter
    Dim sfIDEqualsTo As SearchFilter
    Dim GALTAFENIdPropDef As ExtendedPropertyDefinition
    Dim results As FindItemsResults(Of Item) = Nothing
    Dim bp As PropertySet

    If whatId Is Nothing Then whatId = ""
    If whatGALTAFENId Is Nothing Then whatGALTAFENId = ""
    whatId = whatId.Trim
    whatGALTAFENId = whatGALTAFENId.Trim
    If whatId.Length = 0 AndAlso whatGALTAFENId.Length = 0 Then
      Return (Nothing)
    End If
    ' The returned item always carries the id property, whichever path found it.
    bp = New PropertySet(BasePropertySet.FirstClassProperties)
    bp.Add(GetGALTAFENIdPropDef)

    If whatId.Length > 0 Then
      iid = New ItemId(whatId)
      retItem = Item.Bind(prvService, iid, bp)
    Else
      GALTAFENIdPropDef = GetGALTAFENIdPropDef()
      sfc = New SearchFilter.SearchFilterCollection(LogicalOperator.And)
      ' Both Exists and IsEqualTo must hold, so only items that really carry the property with
      ' this exact value match.
      sfIDExists = New SearchFilter.Exists(GALTAFENIdPropDef)
      sfc.Add(sfIDExists)
      sfIDEqualsTo = New SearchFilter.IsEqualTo(GALTAFENIdPropDef, whatGALTAFENId)
      sfc.Add(sfIDEqualsTo)
      ' The view asks for one item, so when several items share an outside id only the first one
      ' the server returns is used.
      view = New ItemView(1)
      view.Traversal = ItemTraversal.Shallow
      view.PropertySet = New PropertySet(BasePropertySet.FirstClassProperties)
      view.PropertySet.Add(GALTAFENIdPropDef)
      ' The default Contacts folder is searched first, and the default Calendar only when Contacts
      ' gives nothing; subfolders are skipped because the traversal is shallow.
      results = prvService.FindItems(WellKnownFolderName.Contacts, sfc, view)
      If results.Items.Count = 0 Then
        results = prvService.FindItems(WellKnownFolderName.Calendar, sfc, view)
      End If
      If (results.Items().Count > 0) Then
        retItem = results.Items(0)
      End If

    End If
    Return (retItem)
  End Function

  ''' <summary>
  ''' Finds the appointment by Exchange id alone, writes the outside id and a copy of the Exchange
  ''' id into it, and saves both in one update.
  ''' </summary>
  Public Sub AddGaltaFenIdToAppointment(ByVal whatExcId As String, ByVal whatPCCId As String)
    Dim app As Appointment
    Dim pccIdPropDef As ExtendedPropertyDefinition
    Dim exchIdPropDef As ExtendedPropertyDefinition

    ' Passing an empty outside id makes GetAppointment bind by the Exchange id, so Nothing comes
    ' back here only when whatExcId is blank.
    app = GetAppointment(whatExcId, "")
    If app Is Nothing Then
      Throw New Exception("Appointment with id " & whatExcId & " not found")
    End If
    pccIdPropDef = GetGALTAFENIdPropDef()
    app.SetExtendedProperty(pccIdPropDef, whatPCCId)
    ' The stored Exchange id is what GetNewAddedAppointments compares with the item's current
    ' UniqueId to tell the original from a copy.
    exchIdPropDef = GetOriginalExchangeIdPropDef()
    app.SetExtendedProperty(exchIdPropDef, whatExcId)
    ' AlwaysOverwrite writes the two properties even if the item changed on the server after it
    ' was bound, so no change-key conflict is raised.
    app.Update(ConflictResolutionMode.AlwaysOverwrite)

  End Sub

  ''' <summary>
  ''' Returns appointments in the named calendar that have no id property yet and have not ended,
  ''' with their bodies loaded as plain text; a missing calendar gives an empty array and is never
  ''' created here.
  ''' </summary>
  Public Function GetNewAppointments(whatCalendarName As String) As Appointment()
    Dim sfc As SearchFilter.SearchFilterCollection
    Dim isOfCalendarType As SearchFilter
    Dim tooOld As SearchFilter
    Dim results As FindItemsResults(Of Item) = Nothing
    Dim l As New List(Of Item)
    Dim startExclusionDT As Date
    Dim now As DateTime
    Dim myCalendarFolder As CalendarFolder
    Dim externalGALTAFENIdPropDef As ExtendedPropertyDefinition
    Dim notHavingExtId As SearchFilter
    Dim view As ItemView
    Dim calLength As Integer
    Dim schleifencounter As Integer
    Dim result As Appointment()
    Dim list1 As Appointment()
    Dim pSet As PropertySet

    now = DateAndTime.Now
    startExclusionDT = DateAndTime.Now.AddMonths(1)
    ' The NoCreate lookup is used so that asking for new appointments never adds a calendar folder
    ' to the mailbox.
    myCalendarFolder = GetCalendarFolderByNameNoCreate(whatCalendarName)
    If myCalendarFolder Is Nothing Then
      list1 = New Appointment() {}
      Return (list1)
    End If
    view = New ItemView(100)
    view.Traversal = ItemTraversal.Shallow
    '******** QUERY CONDITION ***********
    externalGALTAFENIdPropDef = GetGALTAFENIdPropDef()
    view.PropertySet = New PropertySet(PropertySet.FirstClassProperties)
    view.PropertySet.Add(externalGALTAFENIdPropDef)
    ' Create the search filter collection.
    sfc = New SearchFilter.SearchFilterCollection(LogicalOperator.And)
    ' The class must equal IPM.Appointment exactly, so only items of that precise class are
    ' considered.
    isOfCalendarType = New SearchFilter.IsEqualTo(ItemSchema.ItemClass, "IPM.Appointment")
    sfc.Add(isOfCalendarType)
    ' Items already carrying the id property are excluded, which is what makes them new from the
    ' outside id's point of view.
    notHavingExtId = New SearchFilter.Not(New SearchFilter.Exists(externalGALTAFENIdPropDef))
    sfc.Add(notHavingExtId)
    ' Keeps appointments whose end is after now: at 10:00 one running from 9:00 to 11:00 is still
    ' returned, while one that ended at 9:30 is not.
    tooOld = New SearchFilter.IsGreaterThan(AppointmentSchema.[End], now)
    sfc.Add(tooOld)

    ' One view of 100 items is read, so at most 100 appointments come back per call.
    results = prvService.FindItems(myCalendarFolder.Id, sfc, view)

    calLength = results.Items.Count
    ' ReDim with an upper bound of count minus one gives an empty array when nothing matched,
    ' since a bound of -1 means zero elements, and that array is returned at once.
    ReDim result(calLength - 1)
    If calLength <= 0 Then
      Return (result)
    End If
    ' The items are copied into a List(Of Item) because LoadPropertiesForItems takes a collection
    ' of items.
    For schleifencounter = 0 To calLength - 1
      l.Add(results.Items(schleifencounter))
    Next
    ' FindItems does not return bodies, so a second batched request loads the first-class
    ' properties with the body as plain text for all found items at once.
    pSet = New PropertySet(BasePropertySet.FirstClassProperties)
    pSet.RequestedBodyType = BodyType.Text
    prvService.LoadPropertiesForItems(l, pSet)

    For schleifencounter = 0 To calLength - 1
      ' Each item is stored in an Appointment slot; the class filter above ensures the found items
      ' are appointments.
      result(schleifencounter) = l(schleifencounter)
    Next
    Return (result)
  End Function

  ''' <summary>
  ''' Binds the folder by id with its default first-class properties, costing one server request per
  ''' call.
  ''' </summary>
  Public Function GetFolderWithId(ByVal whatFolderId As FolderId) As Folder
    GetFolderWithId = Folder.Bind(prvService, whatFolderId)
  End Function

  ''' <summary>
  ''' An Exchange id is bound directly, whatever calendar name is given; only the outside-id path
  ''' uses the named calendar, and it returns Nothing when that calendar does not exist.
  ''' </summary>
  Public Function GetAppointment(whatCalendarName As String, whatId As String, whatGALTAFENId As String) As Appointment
    Dim bAppointment As Appointment
    Dim sfc As SearchFilter.SearchFilterCollection
    Dim iid As ItemId
    Dim result As Item
    Dim view As ItemView
    Dim sfIDExists As SearchFilter
    Dim sfIDEqualsTo As SearchFilter
    Dim GALTAFENIdPropDef As ExtendedPropertyDefinition
    Dim results As FindItemsResults(Of Item) = Nothing
    Dim bp As PropertySet
    Dim calFolder As Folder

    If whatId Is Nothing Then whatId = ""
    If whatGALTAFENId Is Nothing Then whatGALTAFENId = ""
    whatId = whatId.Trim
    whatGALTAFENId = whatGALTAFENId.Trim
    If whatId.Length = 0 AndAlso whatGALTAFENId.Length = 0 Then
      Return (Nothing)
    End If
    bp = New PropertySet(BasePropertySet.FirstClassProperties)
    bp.Add(GetGALTAFENIdPropDef)
    ' Requesting text bodies means a bound appointment comes back with its body as plain text
    ' rather than HTML.
    bp.RequestedBodyType = BodyType.Text
    If whatId.Length > 0 Then
      iid = New ItemId(whatId)
      bAppointment = Appointment.Bind(prvService, iid, bp)
    Else
      ' The NoCreate lookup keeps a search in an unknown calendar from creating an empty folder.
      calFolder = GetCalendarFolderByNameNoCreate(whatCalendarName)
      If calFolder Is Nothing Then Return (Nothing)
      GALTAFENIdPropDef = GetGALTAFENIdPropDef()
      sfc = New SearchFilter.SearchFilterCollection(LogicalOperator.And)
      sfIDExists = New SearchFilter.Exists(GALTAFENIdPropDef)
      sfc.Add(sfIDExists)
      sfIDEqualsTo = New SearchFilter.IsEqualTo(GALTAFENIdPropDef, whatGALTAFENId)
      sfc.Add(sfIDEqualsTo)
      ' One item is requested, so the first match wins if several appointments in this calendar
      ' share the outside id.
      view = New ItemView(1)
      view.Traversal = ItemTraversal.Shallow
      view.PropertySet = bp
      results = prvService.FindItems(calFolder.Id, sfc, view)
      If results.Items.Count > 0 Then
        result = results.Items(0)
        bAppointment = result
      End If
    End If
    Return (bAppointment)
  End Function

  ''' <summary>
  ''' Without an Exchange id, searches the default Calendar first and then each calendar folder
  ''' directly under it, stopping at the first folder that holds a match.
  ''' </summary>
  Public Function GetAppointment(whatId As String, whatGALTAFENId As String) As Appointment
    Dim sfc As SearchFilter.SearchFilterCollection
    Dim iid As ItemId
    Dim retAppointment As Appointment
    Dim view As ItemView
    Dim sfIDExists As SearchFilter
    Dim isOfCalendarType As SearchFilter
    Dim sfIDEqualsTo As SearchFilter
    Dim GALTAFENIdPropDef As ExtendedPropertyDefinition
    Dim results As FindItemsResults(Of Item) = Nothing
    Dim bp As PropertySet
    Dim allFolders As FindFoldersResults
    Dim fview As FolderView
    Dim f As Folder

    If whatId Is Nothing Then whatId = ""
    If whatGALTAFENId Is Nothing Then whatGALTAFENId = ""
    whatId = whatId.Trim
    whatGALTAFENId = whatGALTAFENId.Trim
    If whatId.Length = 0 AndAlso whatGALTAFENId.Length = 0 Then
      Return (Nothing)
    End If
    bp = New PropertySet(BasePropertySet.FirstClassProperties)
    bp.Add(GetGALTAFENIdPropDef)

    If whatId.Length > 0 Then
      iid = New ItemId(whatId)
      retAppointment = Appointment.Bind(prvService, iid, bp)
    Else
      GALTAFENIdPropDef = GetGALTAFENIdPropDef()
      sfc = New SearchFilter.SearchFilterCollection(LogicalOperator.And)
      sfIDExists = New SearchFilter.Exists(GALTAFENIdPropDef)
      sfc.Add(sfIDExists)
      sfIDEqualsTo = New SearchFilter.IsEqualTo(GALTAFENIdPropDef, whatGALTAFENId)
      ' The class test exists only on this search path; binding by Exchange id does not check the
      ' item class.
      isOfCalendarType = New SearchFilter.IsEqualTo(ItemSchema.ItemClass, "IPM.Appointment")
      sfc.Add(sfIDEqualsTo)
      sfc.Add(isOfCalendarType)
      view = New ItemView(1)
      view.Traversal = ItemTraversal.Shallow
      view.PropertySet = New PropertySet(BasePropertySet.FirstClassProperties)
      view.PropertySet.Add(GALTAFENIdPropDef)
      results = prvService.FindItems(WellKnownFolderName.Calendar, sfc, view)
      If results.Items.Count > 0 Then
        retAppointment = results.Items(0)
      Else
        ' Only the first 100 direct child folders of Calendar are looked at; folders created by
        ' GetCalendarFolderByName are saved directly under Calendar, so they are covered, while
        ' deeper ones are not.
        fview = New FolderView(100)
        fview.Traversal = FolderTraversal.Shallow
        fview.PropertySet = New PropertySet(BasePropertySet.FirstClassProperties)
        allFolders = prvService.FindFolders(WellKnownFolderName.Calendar, fview)
        For Each f In allFolders
          ' Non-calendar child folders are skipped so the appointment filter is only run where
          ' appointments can be.
          If TypeOf f Is CalendarFolder Then
            ' The same filter and one-item view are reused for each folder, and the loop exits as
            ' soon as one folder returns a match.
            results = prvService.FindItems(f.Id, sfc, view)
            If results.Items.Count > 0 Then
              retAppointment = results.Items(0)
              Exit For
            End If
          End If
        Next
      End If
    End If
    Return (retAppointment)
  End Function

  ''' <summary>
  ''' Same lookup scheme as GetItem, restricted to the default Contacts folder and to items whose
  ''' class equals IPM.CONTACT.
  ''' </summary>
  Public Function GetContact(whatId As String, whatGALTAFENId As String) As Contact
    Dim sfc As SearchFilter.SearchFilterCollection
    Dim sfContact As SearchFilter
    Dim iid As ItemId
    Dim retContact As Contact
    Dim view As ItemView
    Dim sfIDExists As SearchFilter
    Dim sfIDEqualsTo As SearchFilter
    Dim GALTAFENIdPropDef As ExtendedPropertyDefinition
    Dim results As FindItemsResults(Of Item) = Nothing
    Dim bp As PropertySet

    If whatId Is Nothing Then whatId = ""
    If whatGALTAFENId Is Nothing Then whatGALTAFENId = ""
    whatId = whatId.Trim
    whatGALTAFENId = whatGALTAFENId.Trim
    If whatId.Length = 0 AndAlso whatGALTAFENId.Length = 0 Then
      Return (Nothing)
    End If
    bp = New PropertySet(BasePropertySet.FirstClassProperties)
    bp.Add(GetGALTAFENIdPropDef)

    If whatId.Length > 0 Then
      iid = New ItemId(whatId)
      retContact = Contact.Bind(prvService, iid, bp)
    Else
      GALTAFENIdPropDef = GetGALTAFENIdPropDef()
      sfc = New SearchFilter.SearchFilterCollection(LogicalOperator.And)
      sfIDExists = New SearchFilter.Exists(GALTAFENIdPropDef)
      sfc.Add(sfIDExists)
      sfIDEqualsTo = New SearchFilter.IsEqualTo(GALTAFENIdPropDef, whatGALTAFENId)
      sfContact = New SearchFilter.IsEqualTo(ItemSchema.ItemClass, "IPM.CONTACT")
      sfc.Add(sfIDEqualsTo)
      sfc.Add(sfContact)
      view = New ItemView(1)
      view.Traversal = ItemTraversal.Shallow
      view.PropertySet = New PropertySet(BasePropertySet.FirstClassProperties)
      view.PropertySet.Add(GALTAFENIdPropDef)
      results = prvService.FindItems(WellKnownFolderName.Contacts, sfc, view)
      If results.Items.Count > 0 Then
        retContact = results.Items(0)
      End If
    End If
    Return (retContact)
  End Function

  ''' <summary>
  ''' Picks the lookup by type code: C uses GetContact, A uses the two-argument GetAppointment that
  ''' also searches child calendars, and any other code uses GetItem; CompareTo is case-sensitive,
  ''' so a lowercase code falls through to GetItem.
  ''' </summary>
  Public Sub DeleteItem(whatId As String, whatPC_CADDIE_ID As String, whatItemType As String, moveToDeleted As Boolean)
    Dim it As Item
    Dim theException As Exception

    If whatItemType.CompareTo("C") = 0 Then
      it = Me.GetContact(whatId, whatPC_CADDIE_ID)
    ElseIf whatItemType.CompareTo("A") = 0 Then
      it = Me.GetAppointment(whatId, whatPC_CADDIE_ID)
    Else
      it = Me.GetItem(whatId, whatPC_CADDIE_ID)
    End If

    If it Is Nothing Then
      ' A missing item is reported with the fixed message ITEM_NOT_FOUND, as SaveContact and
      ' SaveAppointment use CONTACT_NOT_FOUND and APPOINTMENT_NOT_FOUND.
      Throw New Exception("ITEM_NOT_FOUND")
    End If
    Try
      ' MoveToDeletedItems leaves the item recoverable in Deleted Items, while HardDelete removes
      ' it permanently.
      If moveToDeleted Then
        it.Delete(DeleteMode.MoveToDeletedItems)
      Else
        it.Delete(DeleteMode.HardDelete)
      End If
    Catch ex As Exception
      theException = ex
    End Try
    If theException IsNot Nothing Then
      Throw theException
    End If

  End Sub

  Public Sub SaveContact(whatId As String,
                         whatPC_CADDIE_ID_In As String,
                         hasPC_CADDIE_ID As Boolean,
                         whatPC_CADDIE_ID As String,
                         hasGivenName As Boolean,
                         whatGivenName As String,
                         hasInitials As Boolean,
                         whatInitials As String,
                         hasSurname As Boolean,
                         whatSurName As String,
                         hasBirthDay As Boolean,
                         whatBirthDay As Nullable(Of DateTime),
                         hasHomeStreet As Boolean,
                         whatHomeStreet As String,
                         hasHomePostCode As Boolean,
                         whatHomePostCode As String,
                         hasHomeTown As Boolean,
                         whatHomeTown As String,
                         hasHomeCountry As Boolean,
                         whatHomeCountry As String,
                         hasCompanyName As Boolean,
                         whatCompanyName As String,
                         hasDepartment As Boolean,
                         whatDepartment As String,
                         hasPrimaryPhone As Boolean,
                         whatPrimaryPhone As String,
                         hasPrimaryFax As Boolean,
                         whatPrimaryFax As String,
                         hasHomePhone As Boolean,
                         whatHomePhone As String,
                         hasMobilePhone As Boolean,
                         whatMobilePhone As String,
                         hasCompanyPhone As Boolean,
                         whatCompanyPhone As String,
                         hasEmail1 As Boolean,
                         whatEmail1 As String,
                         hasEmail2 As Boolean,
                         whatEmail2 As String,
                         hasEmail3 As Boolean,
                         whatEmail3 As String,
                         hasBusinessStreet As Boolean,
                         whatBusinessStreet As String,
                         hasBusinessPO As Boolean,
                         whatBusinessPO As String,
                         hasBusinessTown As Boolean,
                         whatBusinessTown As String,
                         hasBusinessCountry As Boolean,
                         whatBusinessCountry As String,
                         hasBusinessPhone As Boolean,
                         whatBusinessPhone As String,
                         hasBusinessMobile As Boolean,
                         whatBusinessMobile As String,
                         hasBusinessFax As Boolean,
                         whatBusinessFax As String,
                         hasBusinessWeb As Boolean,
                         whatBusinessWeb As String,
                         hasTitle As Boolean,
                         whatTitle As String)
    ' Every field comes as a has flag plus a value; only flagged values are written, and a flagged
    ' value is written exactly as given, so a flagged empty string clears that field.
    Dim modified As Boolean = False
    ' The contact is found by Exchange id or by the old outside id in whatPC_CADDIE_ID_In;
    ' whatPC_CADDIE_ID is the new value written further down.
    Dim c As Contact = GetContact(whatId, whatPC_CADDIE_ID_In)
    Dim pccIdPropDef As ExtendedPropertyDefinition
    Dim ep As ExtendedProperty
    Dim bg As Boolean
    Dim prId As Guid?


    If c Is Nothing Then
      Throw New Exception("CONTACT_NOT_FOUND")
    End If

    If hasTitle Then
      modified = True
      c.JobTitle = whatTitle
    End If
    If hasGivenName Then
      modified = True
      c.GivenName = whatGivenName
    End If
    If hasInitials Then
      modified = True
      c.Initials = whatInitials
    End If
    If hasSurname Then
      modified = True
      c.Surname = whatSurName
    End If
    If hasBirthDay Then
      modified = True
      c.Birthday = whatBirthDay
    End If

    ' Address parts are handled as one block per address: an existing Home entry gets each flagged
    ' part, while a missing entry is created only when at least one of the four values is
    ' non-empty.
    If hasHomeStreet OrElse hasHomePostCode OrElse hasHomeTown OrElse hasHomeCountry Then
      If c.PhysicalAddresses.Contains(PhysicalAddressKey.Home) Then
        If hasHomeStreet Then
          modified = True
          c.PhysicalAddresses.Item(PhysicalAddressKey.Home).Street = whatHomeStreet
        End If
        If hasHomePostCode Then
          modified = True
          c.PhysicalAddresses.Item(PhysicalAddressKey.Home).PostalCode = whatHomePostCode
        End If
        If hasHomeTown Then
          modified = True
          c.PhysicalAddresses.Item(PhysicalAddressKey.Home).City = whatHomeTown
        End If
        If hasHomeCountry Then
          modified = True
          c.PhysicalAddresses.Item(PhysicalAddressKey.Home).CountryOrRegion = whatHomeCountry
        End If
      Else
        ' The values are tested here regardless of their flags, so all four must be non-Nothing;
        ' if only unflagged values are non-empty, an empty entry is created and none of them is
        ' written.
        If whatHomeStreet.Length > 0 OrElse
            whatHomePostCode.Length > 0 OrElse
            whatHomeTown.Length > 0 OrElse whatHomeCountry.Length > 0 Then
          ' A fresh PhysicalAddressEntry is put under the key before its parts are set, because
          ' the entry does not yet exist in the collection.
          c.PhysicalAddresses.Item(PhysicalAddressKey.Home) = New PhysicalAddressEntry()
          If hasHomeStreet Then
            modified = True
            c.PhysicalAddresses.Item(PhysicalAddressKey.Home).Street = whatHomeStreet
          End If
          If hasHomePostCode Then
            modified = True
            c.PhysicalAddresses.Item(PhysicalAddressKey.Home).PostalCode = whatHomePostCode
          End If
          If hasHomeTown Then
            modified = True
            c.PhysicalAddresses.Item(PhysicalAddressKey.Home).City = whatHomeTown
          End If
          If hasHomeCountry Then
            modified = True
            c.PhysicalAddresses.Item(PhysicalAddressKey.Home).CountryOrRegion = whatHomeCountry
          End If
        End If
      End If
    End If

    ' Same rules as the Home block, applied to the Business address with the four business values.
    If hasBusinessStreet OrElse hasBusinessPO OrElse hasBusinessTown OrElse hasBusinessCountry Then
      If c.PhysicalAddresses.Contains(PhysicalAddressKey.Business) Then
        If hasBusinessStreet Then
          modified = True
          c.PhysicalAddresses.Item(PhysicalAddressKey.Business).Street = whatBusinessStreet
        End If
        If hasBusinessPO Then
          modified = True
          c.PhysicalAddresses.Item(PhysicalAddressKey.Business).PostalCode = whatBusinessPO
        End If
        If hasBusinessTown Then
          modified = True
          c.PhysicalAddresses.Item(PhysicalAddressKey.Business).City = whatBusinessTown
        End If
        If hasBusinessCountry Then
          modified = True
          c.PhysicalAddresses.Item(PhysicalAddressKey.Business).CountryOrRegion = whatBusinessCountry
        End If
      Else
        If whatBusinessStreet.Length > 0 OrElse
            whatBusinessPO.Length > 0 OrElse
            whatBusinessTown.Length > 0 OrElse whatBusinessCountry.Length > 0 Then
          c.PhysicalAddresses.Item(PhysicalAddressKey.Business) = New PhysicalAddressEntry()
          If hasBusinessStreet Then
            modified = True
            c.PhysicalAddresses.Item(PhysicalAddressKey.Business).Street = whatBusinessStreet
          End If
          If hasBusinessPO Then
            modified = True
            c.PhysicalAddresses.Item(PhysicalAddressKey.Business).PostalCode = whatBusinessPO
          End If
          If hasBusinessTown Then
            modified = True
            c.PhysicalAddresses.Item(PhysicalAddressKey.Business).City = whatBusinessTown
          End If
          If hasBusinessCountry Then
            modified = True
            c.PhysicalAddresses.Item(PhysicalAddressKey.Business).CountryOrRegion = whatBusinessCountry
          End If
        End If
      End If
    End If

    If hasCompanyName Then
      modified = True
      c.CompanyName = whatCompanyName
    End If
    If hasDepartment Then
      modified = True
      c.Department = whatDepartment
    End If
    If hasPrimaryPhone Then
      modified = True
      ' Each flagged phone number replaces the entry under its key; the primary fax goes to the
      ' HomeFax key, the same key AddContact uses.
      c.PhoneNumbers.Item(PhoneNumberKey.PrimaryPhone) = whatPrimaryPhone
    End If
    If hasPrimaryFax Then
      modified = True
      c.PhoneNumbers.Item(PhoneNumberKey.HomeFax) = whatPrimaryFax
    End If
    If hasHomePhone Then
      modified = True
      c.PhoneNumbers.Item(PhoneNumberKey.HomePhone) = whatHomePhone
    End If
    If hasMobilePhone Then
      modified = True
      c.PhoneNumbers.Item(PhoneNumberKey.MobilePhone) = whatMobilePhone
    End If
    If hasCompanyPhone Then
      modified = True
      c.PhoneNumbers.Item(PhoneNumberKey.CompanyMainPhone) = whatCompanyPhone
    End If
    If hasEmail1 Then
      modified = True
      ' A String assigned to the e-mail entry is converted to an EmailAddress by the library's
      ' implicit conversion.
      c.EmailAddresses.Item(EmailAddressKey.EmailAddress1) = whatEmail1
    End If
    If hasEmail2 Then
      modified = True
      c.EmailAddresses.Item(EmailAddressKey.EmailAddress2) = whatEmail2
    End If
    If hasEmail3 Then
      modified = True
      c.EmailAddresses.Item(EmailAddressKey.EmailAddress3) = whatEmail3
    End If
    If hasBusinessFax Then
      modified = True
      c.PhoneNumbers.Item(PhoneNumberKey.BusinessFax) = whatBusinessFax
    End If
    If hasBusinessPhone Then
      modified = True
      c.PhoneNumbers.Item(PhoneNumberKey.BusinessPhone) = whatBusinessPhone
    End If
    If hasBusinessMobile Then
      modified = True
      ' The business mobile number is kept under BusinessPhone2, matching AddContact.
      c.PhoneNumbers.Item(PhoneNumberKey.BusinessPhone2) = whatBusinessMobile
    End If
    If hasBusinessWeb Then
      modified = True
      c.BusinessHomePage = whatBusinessWeb
    End If
    ' The new outside id replaces the first loaded extended property whose property set GUID
    ' equals the id's set; the match is by set GUID alone, not by property name.
    If hasPC_CADDIE_ID Then
      modified = True
      bg = False
      pccIdPropDef = GetGALTAFENIdPropDef()
      ' The contact's extended properties include the id property because GetContact loaded it, so
      ' an existing tag is found here and overwritten in place.
      For Each ep In c.ExtendedProperties
        prId = ep.PropertyDefinition.PropertySetId
        If prId.HasValue AndAlso ep.PropertyDefinition.PropertySetId.Value.CompareTo(pccIdPropDef.PropertySetId.Value) = 0 Then
          ep.Value = whatPC_CADDIE_ID
          bg = True
          Exit For
        End If
      Next
      ' When no tag was found, a new one is added with the full definition from
      ' GetGALTAFENIdPropDef.
      If Not bg Then
        c.SetExtendedProperty(pccIdPropDef, whatPC_CADDIE_ID)
      End If
    End If
    ' The contact is written only when a field flag was set.
    If modified Then
      c.Update(ConflictResolutionMode.AlwaysOverwrite)
    End If

  End Sub

  ''' <summary>
  ''' Creates an appointment in the calendar named whatCalendarName, which is made under the default
  ''' Calendar when missing; no name means the default Calendar. The attendees are separated by ";".
  ''' The enum fields take their integer codes, and the reminder is set only when hasReminder. No
  ''' invitations are sent. The new appointment's Exchange UniqueId is returned.
  ''' </summary>
  Public Function AddAppointment(whatPC_CADDIE_Id As String,
                                 whatStart As DateTime,
                                 whatEnd As DateTime,
                                 whatCalendarName As String,
                                 whatCategory As String,
                                 whatSubject As String,
                                 whatBody As String,
                                 whatLocation As String,
                                 whatAttendees As String,
                                 whatFreeBusy As Integer,
                                 whatImportance As Integer,
                                 whatSensitivity As Integer,
                                 hasReminder As Boolean,
                                 whatReminderMinutes As Integer) As String
    Dim app As New Appointment(prvService)
    Dim calFolder As Folder

    ' whatCalendarName must not be Nothing, since its Length is read; an empty name binds the
    ' default Calendar without searching.
    If whatCalendarName.Length = 0 Then
      calFolder = Folder.Bind(prvService, WellKnownFolderName.Calendar)
    Else
      calFolder = GetCalendarFolderByName(whatCalendarName)
    End If
    app.Start = whatStart
    app.[End] = whatEnd
    app.Subject = whatSubject
    app.Body = New MessageBody(BodyType.Text, whatBody)
    app.Location = whatLocation
    If whatCategory.Length > 0 Then
      app.Categories.Add(whatCategory)
    End If
    SetRequiredAttendees(app, whatAttendees)
    ' The integer codes are cast straight to the enum types without a range check, so a number
    ' outside the enum is passed on as it is.
    app.LegacyFreeBusyStatus = CType(whatFreeBusy, LegacyFreeBusyStatus)
    app.Importance = CType(whatImportance, Importance)
    app.Sensitivity = CType(whatSensitivity, Sensitivity)
    If hasReminder Then
      app.IsReminderSet = True
      app.ReminderMinutesBeforeStart = whatReminderMinutes
    End If
    ' The tag is set before the first save, so the appointment is created already tagged and
    ' GetNewAddedAppointments will not report it as new.
    If whatPC_CADDIE_Id.Length > 0 Then
      app.SetExtendedProperty(GetGALTAFENIdPropDef(), whatPC_CADDIE_Id)
    End If
    ' The server assigns the id during Save, which is why app.Id can only be read after this line.
    app.Save(calFolder.Id, SendInvitationsMode.SendToNone)
    Return (app.Id.UniqueId)
  End Function

  ''' <summary>
  ''' Each has* flag decides whether its paired value is written, as in SaveContact. The
  ''' appointment is found by whatId or whatPC_CADDIE_ID_In as GetAppointment(id, pccId) finds it.
  ''' The start date and the start time (minutes after midnight) each replace their own part of the
  ''' start; the duration is kept unless a new one is given. No updates are sent.
  ''' </summary>
  Public Sub SaveAppointment(whatId As String,
                             whatPC_CADDIE_ID_In As String,
                             hasPC_CADDIE_ID As Boolean,
                             whatPC_CADDIE_ID As String,
                             hasStartDate As Boolean,
                             whatStartDate As Nullable(Of DateTime),
                             hasStartTime As Boolean,
                             whatStartMinutes As Nullable(Of Integer),
                             hasDuration As Boolean,
                             whatDurationMinutes As Nullable(Of Integer),
                             hasSubject As Boolean,
                             whatSubject As String,
                             hasBody As Boolean,
                             whatBody As String,
                             hasLocation As Boolean,
                             whatLocation As String,
                             hasAttendees As Boolean,
                             whatAttendees As String,
                             hasFreeBusy As Boolean,
                             whatFreeBusy As Integer,
                             hasImportance As Boolean,
                             whatImportance As Integer,
                             hasSensitivity As Boolean,
                             whatSensitivity As Integer,
                             hasReminder As Boolean,
                             whatReminderMinutes As Integer)
    ' The two-argument GetAppointment also searches child calendars, so the appointment may sit in
    ' any calendar directly under the default one.
    Dim app As Appointment = GetAppointment(whatId, whatPC_CADDIE_ID_In)
    Dim start As DateTime
    Dim duration As TimeSpan

    If app Is Nothing Then
      Throw New Exception("APPOINTMENT_NOT_FOUND")
    End If
    ' Start and duration are taken from the stored appointment first, so any part not flagged
    ' keeps its current value.
    start = app.Start
    duration = app.Duration
    If hasStartDate Then
      ' Replaces only the date: a start of 10 March 14:30 with a new date of 12 March becomes 12
      ' March 14:30.
      start = whatStartDate.Value.Date + start.TimeOfDay
    End If
    If hasStartTime Then
      ' Applied after the date, so both parts combine: 570 minutes on 12 March gives 12 March
      ' 09:30; a flagged Nullable without a value makes Value throw.
      start = start.Date.AddMinutes(whatStartMinutes.Value)
    End If
    ' The duration was read from the old start and end, so a 90-minute appointment keeps 90
    ' minutes unless a new length is given.
    If hasDuration Then
      duration = TimeSpan.FromMinutes(whatDurationMinutes.Value)
    End If
    app.Start = start
    ' The end is always recomputed from the new start, so moving the start moves the end by the
    ' same amount.
    app.[End] = start + duration
    If hasSubject Then
      app.Subject = whatSubject
    End If
    If hasBody Then
      app.Body = New MessageBody(BodyType.Text, whatBody)
    End If
    If hasLocation Then
      app.Location = whatLocation
    End If
    If hasAttendees Then
      ' Existing required attendees are cleared first so the list is replaced rather than appended
      ' to.
      app.RequiredAttendees.Clear()
      SetRequiredAttendees(app, whatAttendees)
    End If
    If hasFreeBusy Then
      app.LegacyFreeBusyStatus = CType(whatFreeBusy, LegacyFreeBusyStatus)
    End If
    If hasImportance Then
      app.Importance = CType(whatImportance, Importance)
    End If
    If hasSensitivity Then
      app.Sensitivity = CType(whatSensitivity, Sensitivity)
    End If
    If hasReminder Then
      app.IsReminderSet = True
      app.ReminderMinutesBeforeStart = whatReminderMinutes
    End If
    If hasPC_CADDIE_ID Then
      app.SetExtendedProperty(GetGALTAFENIdPropDef(), whatPC_CADDIE_ID)
    End If
    ' AlwaysOverwrite with SendToNone writes the changes over any server-side edits and sends no
    ' update messages to attendees.
    app.Update(ConflictResolutionMode.AlwaysOverwrite, SendInvitationsOrCancellationsMode.SendToNone)

  End Sub

  ''' <summary>
  ''' Returns False and writes nothing when the appointment already has these times.
  ''' </summary>
  Public Function OverwriteAppointmentDateTime(whatId As String, whatStart As DateTime, whatEnd As DateTime) As Boolean
    ' Binds by Exchange id with first-class properties so Start and End can be compared with the
    ' requested times.
    Dim app As Appointment = Appointment.Bind(prvService, New ItemId(whatId), New PropertySet(BasePropertySet.FirstClassProperties))

    ' DateTime equality compares ticks only, so matching times skip the Update request entirely.
    If app.Start = whatStart AndAlso app.[End] = whatEnd Then
      Return (False)
    End If
    app.Start = whatStart
    app.[End] = whatEnd
    app.Update(ConflictResolutionMode.AlwaysOverwrite, SendInvitationsOrCancellationsMode.SendToNone)
    Return (True)
  End Function

  ''' <summary>
  ''' Splits on semicolons and adds each trimmed, non-blank piece: first; ;second adds two
  ''' attendees, first and second, and skips the blank middle piece; whatAttendees must not be
  ''' Nothing.
  ''' </summary>
  Private Sub SetRequiredAttendees(whatAppointment As Appointment, whatAttendees As String)
    For Each attendee As String In whatAttendees.Split(";"c)
      If attendee.Trim.Length > 0 Then
        whatAppointment.RequiredAttendees.Add(attendee.Trim)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Searches every folder level under the default Calendar for a DisplayName equal to whatName and
  ''' returns the first of at most 100 matches, or Nothing when none exists.
  ''' </summary>
  Private Function GetCalendarFolderByNameNoCreate(whatName As String) As CalendarFolder

    ' Specify a search filter that restricts on the DisplayName property.
    Dim folderview As FolderView = New FolderView(100)
    Dim sf As SearchFilter
    Dim results As FindFoldersResults

    ' IdOnly plus DisplayName keeps the folder search light, since callers need only the folder's
    ' id.
    folderview.PropertySet = New PropertySet(BasePropertySet.IdOnly)
    ' Specify the DisplayName property as an additional property to retrieve.
    ' DisplayName is a FolderSchema property, so  you must qualify the property 
    ' with a schema class, in this case, FolderSchema.
    folderview.PropertySet.Add(FolderSchema.DisplayName)
    folderview.Traversal = FolderTraversal.Deep

    sf = New SearchFilter.IsEqualTo(FolderSchema.DisplayName, whatName)
    results = prvService.FindFolders(WellKnownFolderName.Calendar, sf, folderview)
    If (results.TotalCount = 0) Then
      Return (Nothing)
    End If
    Return (results.Folders.Item(0))
  End Function

  ''' <summary>
  ''' Same deep search as GetCalendarFolderByNameNoCreate, but when no folder matches it creates a
  ''' calendar folder with that name directly under the default Calendar.
  ''' </summary>
  Private Function GetCalendarFolderByName(whatName As String) As CalendarFolder

    ' Specify a search filter that restricts on the DisplayName property.
    Dim folderview As FolderView = New FolderView(100)
    Dim sf As SearchFilter
    Dim results As FindFoldersResults
    Dim nf As CalendarFolder

    folderview.PropertySet = New PropertySet(BasePropertySet.IdOnly)
    ' Specify the DisplayName property as an additional property to retrieve.
    ' DisplayName is a FolderSchema property, so  you must qualify the property 
    ' with a schema class, in this case, FolderSchema.
    folderview.PropertySet.Add(FolderSchema.DisplayName)
    folderview.Traversal = FolderTraversal.Deep

    sf = New SearchFilter.IsEqualTo(FolderSchema.DisplayName, whatName)
    results = prvService.FindFolders(WellKnownFolderName.Calendar, sf, folderview)
    If (results.TotalCount = 0) Then
      nf = New CalendarFolder(prvService)
      nf.DisplayName = whatName
      ' After Save the new folder has its server id, so callers can save items into nf.Id straight
      ' away.
      nf.Save(WellKnownFolderName.Calendar)
      Return (nf)
    End If
    Return (results.Folders.Item(0))
  End Function

  ''' <summary>
  ''' Reads the whole calendar once with ids only, so the state returned is a starting point after
  ''' which the sync methods report only later changes; a missing calendar throws instead of
  ''' creating the folder.
  ''' </summary>
  Public Function GetSyncStateForCalendar(whatCalendar As String) As String
    Dim changes As ChangeCollection(Of ItemChange)
    Dim f As Folder
    Dim syncState As String

    f = GetCalendarFolderByNameNoCreate(whatCalendar)
    If f Is Nothing Then
      Throw New Exception("Calendar folder " & whatCalendar & " not found!")
    End If

    ' An empty sync state starts from the beginning of the folder. Batches of at most 512 item
    ' changes are read until none is left, so the state returned here covers every item.
    syncState = ""
    Do
      changes = prvService.SyncFolderItems(f.Id,
                                           PropertySet.IdOnly,
                                           Nothing,
                                           512,
                                           SyncFolderItemsScope.NormalItems,
                                           syncState)
      syncState = changes.SyncState
    Loop While changes.MoreChangesAvailable
    Return (syncState)

  End Function

  ''' <summary>
  ''' Reads one batch of at most 512 changes from whatSyncState and reports created appointments
  ''' that have no outside id, plus copies of tagged appointments after removing their tags; the
  ''' next state comes back in newSyncState and must be passed to the following call.
  ''' </summary>
  Public Function GetNewAddedAppointments(whatSyncState As String, whatCalendar As String, whatReadOnly As Boolean, ByRef newSyncState As String) As List(Of Appointment)
    Dim changes As ChangeCollection(Of ItemChange)
    Dim el As New List(Of Appointment)
    Dim l As New List(Of Item)
    Dim theException As Exception
    Dim hasPC_CADDIE_ID As Boolean
    Dim pccIdString As String
    Dim hasOrigExcId As Boolean
    Dim pccIdPropDef As ExtendedPropertyDefinition
    Dim origExcIdPropDef As ExtendedPropertyDefinition
    Dim calFolder As Folder
    Dim currentAppointment As Appointment
    Dim updated As Boolean
    Dim syncPropSet As PropertySet

    pccIdPropDef = GetGALTAFENIdPropDef()
    origExcIdPropDef = GetOriginalExchangeIdPropDef()
    calFolder = GetCalendarFolderByNameNoCreate(whatCalendar)

    If calFolder Is Nothing Then
      Throw New Exception("Calendar folder " & whatCalendar & " not found!")
    End If

    ' Both tags are asked for in the sync so each created item's extended properties can be
    ' checked without a separate Bind.
    syncPropSet = New PropertySet(BasePropertySet.FirstClassProperties)
    syncPropSet.Add(pccIdPropDef)
    syncPropSet.Add(origExcIdPropDef)
    ' MoreChangesAvailable is not looped on here, so changes beyond the first 512 come in on the
    ' next call with the returned state.
    changes = prvService.SyncFolderItems(calFolder.Id,
                                         syncPropSet,
                                         Nothing,
                                         512,
                                         SyncFolderItemsScope.NormalItems,
                                         whatSyncState)

    For Each ii As ItemChange In changes
      theException = Nothing
      hasOrigExcId = False
      hasPC_CADDIE_ID = False
      updated = False
      ' Only creations whose item is an Appointment are considered; other change types and other
      ' item kinds are ignored.
      If ii.ChangeType = ChangeType.Create AndAlso ii.Item() IsNot Nothing AndAlso TypeOf ii.Item Is Appointment Then
        Try
          currentAppointment = ii.Item
        Catch ex As Exception
          theException = ex
        End Try
        If theException Is Nothing AndAlso currentAppointment IsNot Nothing Then
          For Each ext As ExtendedProperty In currentAppointment.ExtendedProperties
            ' An appointment tagged through AddGaltaFenIdToAppointment keeps its own Exchange id
            ' in ORIGINAL_EXCHANGE_ID. If that stored id differs from the item's current UniqueId,
            ' the item is taken to be a copy of a tagged appointment. Both tags are then removed from
            ' it in the mailbox, so the copy is reported as new rather than mistaken for the original.
            If ext.PropertyDefinition.PropertySetId.HasValue AndAlso ext.PropertyDefinition.PropertySetId.Value.CompareTo(origExcIdPropDef.PropertySetId.Value) = 0 Then
              hasOrigExcId = True
              ' A stored id of Nothing is not compared, so such an item is not treated as a copy.
              If ext.Value IsNot Nothing Then
                pccIdString = CStr(ext.Value)
                If pccIdString.CompareTo(currentAppointment.Id.UniqueId) <> 0 Then
                  'We have a problem here, the owner PC_CADDIE_ID does not match with the actual Exchange ID 
                  ' probably the item has been duplicated. We remove the PC_CADDIE_ID and start over.
                  currentAppointment.RemoveExtendedProperty(pccIdPropDef)
                  currentAppointment.RemoveExtendedProperty(origExcIdPropDef)
                  currentAppointment.Update(ConflictResolutionMode.AlwaysOverwrite, SendInvitationsOrCancellationsMode.SendToNone)
                  updated = True
                  Exit For
                End If
              End If
            End If
          Next
          ' An item not handled as a copy is checked for an outside id; any property in the id's
          ' property set counts, whatever its value.
          If ii.ChangeType = ChangeType.Create AndAlso (Not updated) Then
            For Each ext As ExtendedProperty In currentAppointment.ExtendedProperties
              If ext.PropertyDefinition.PropertySetId.HasValue AndAlso ext.PropertyDefinition.PropertySetId.Value.CompareTo(pccIdPropDef.PropertySetId.Value) = 0 Then
                hasPC_CADDIE_ID = True
                Exit For
              End If
            Next
          End If
          ' Example: a tagged appointment that was copied carries the source's Exchange id, so it
          ' is cleaned and reported; an appointment made by AddAppointment with an outside id has
          ' no stored Exchange id and a tag, so it is not reported.
          If updated OrElse (ii.ChangeType = ChangeType.Create AndAlso Not hasPC_CADDIE_ID) Then
            el.Add(currentAppointment)
          End If
        End If
      End If
    Next
    ' The new state is taken before any delete or load below, so it always covers the batch just
    ' read.
    newSyncState = changes.SyncState
    ' With whatReadOnly, each appointment that would be reported is hard-deleted from the mailbox
    ' without cancellations and an empty list is returned.
    If whatReadOnly AndAlso el.Count > 0 Then
      For Each currentAppointment In el
        currentAppointment.Delete(DeleteMode.HardDelete, SendCancellationsMode.SendToNone)
      Next
      el.Clear()
    End If
    If el.Count > 0 Then
      For Each currentAppointment In el
        l.Add(currentAppointment)
      Next
      ' The sync delivered only the requested properties, so a batched load fetches first-class
      ' properties with text bodies for all reported appointments in one request.
      Dim propSet As PropertySet = New PropertySet(BasePropertySet.FirstClassProperties)
      propSet.RequestedBodyType = BodyType.Text
      prvService.LoadPropertiesForItems(l, propSet)
      el.Clear()
      ' The list is refilled with the same objects, now carrying the loaded properties.
      For Each tmpItem As Item In l
        el.Add(tmpItem)
      Next
    End If
    Return (el)

  End Function

  ''' <summary>
  ''' Returns the Exchange UniqueIds of items deleted from the named calendar since whatSyncState,
  ''' reading one batch of at most 512 changes with ids only; ids are returned because deleted items
  ''' have no properties left to read.
  ''' </summary>
  Public Function GetDeletedAppointments(whatSyncState As String, whatCalendar As String, ByRef newSyncState As String) As List(Of String)
    Dim deletedAppointments As New List(Of String)
    Dim changes As ChangeCollection(Of ItemChange)
    Dim calFolder As Folder = GetCalendarFolderByNameNoCreate(whatCalendar)

    If calFolder Is Nothing Then Throw New Exception("Calendar folder " & whatCalendar & " not found!")

    Dim pSet As PropertySet = New PropertySet(BasePropertySet.IdOnly)

    changes = prvService.SyncFolderItems(calFolder.Id,
                                         pSet,
                                         Nothing,
                                         512,
                                         SyncFolderItemsScope.NormalItems,
                                         whatSyncState)
    For Each ii As ItemChange In changes
      If ii.ChangeType = ChangeType.Delete Then
        deletedAppointments.Add(ii.ItemId.UniqueId)
      End If
    Next
    newSyncState = changes.SyncState
    Return (deletedAppointments)

  End Function


  ''' <summary>
  ''' Returns the trimmed outside ids of appointments changed in the named calendar since
  ''' whatSyncState; creations and read-flag changes are skipped, and changed appointments without
  ''' an outside id are left out.
  ''' </summary>
  Public Function GetChangedAppointments(whatSyncState As String, whatCalendar As String, ByRef newSyncState As String) As List(Of String)
    Dim changedAppointments As New List(Of String)
    Dim changes As ChangeCollection(Of ItemChange)
    Dim appointment As Appointment
    Dim theException As Exception
    Dim calFolder As Folder
    Dim pccIdpropDef As ExtendedPropertyDefinition

    pccIdpropDef = GetGALTAFENIdPropDef()
    calFolder = GetCalendarFolderByNameNoCreate(whatCalendar)

    If calFolder Is Nothing Then Throw New Exception("Calendar folder " & whatCalendar & " not found!")

    Dim pSet As PropertySet = New PropertySet(BasePropertySet.IdOnly)
    ' Only the id and the outside id are requested, because the outside id is all this method
    ' reports.
    pSet.Add(pccIdpropDef)
    changes = prvService.SyncFolderItems(calFolder.Id,
                                         pSet,
                                         Nothing,
                                         512,
                                         SyncFolderItemsScope.NormalItems,
                                         whatSyncState)
    For Each ii As ItemChange In changes
      theException = Nothing
      ' Delete changes carry no item, so the Item test also keeps them out of this list.
      If ii.ChangeType <> ChangeType.Create AndAlso ii.ChangeType <> ChangeType.ReadFlagChange AndAlso ii.Item() IsNot Nothing AndAlso TypeOf ii.Item Is Appointment Then
        Try
          appointment = ii.Item
        Catch ex As Exception
          theException = ex
        End Try
        If theException Is Nothing AndAlso appointment IsNot Nothing Then
          For Each ext As ExtendedProperty In appointment.ExtendedProperties
            If ext.PropertyDefinition.PropertySetId.HasValue AndAlso ext.PropertyDefinition.PropertySetId.Value.CompareTo(pccIdpropDef.PropertySetId.Value) = 0 Then
              If ext.Value IsNot Nothing Then
                changedAppointments.Add(CType(ext.Value, String).Trim)
              End If
              Exit For
            End If
          Next
        End If
      End If
    Next
    newSyncState = changes.SyncState
    Return (changedAppointments)

  End Function

  ''' <summary>
  ''' Same scheme as GetChangedAppointments for the default Contacts folder; the state passed in
  ''' must come from a previous sync of that Contacts folder.
  ''' </summary>
  Public Function GetChangedContacts(whatSyncState As String, ByRef newSyncState As String) As List(Of String)
    Dim changedContacts As New List(Of String)
    Dim changes As ChangeCollection(Of ItemChange)
    Dim contact As Contact
    Dim theException As Exception
    Dim calFolder As Folder
    Dim pccIdpropDef As ExtendedPropertyDefinition

    pccIdpropDef = GetGALTAFENIdPropDef()
    calFolder = Folder.Bind(prvService, WellKnownFolderName.Contacts)

    Dim pSet As PropertySet = New PropertySet(BasePropertySet.IdOnly)
    pSet.Add(pccIdpropDef)
    changes = prvService.SyncFolderItems(calFolder.Id,
                                         pSet,
                                         Nothing,
                                         512,
                                         SyncFolderItemsScope.NormalItems,
                                         whatSyncState)
    For Each ii As ItemChange In changes
      theException = Nothing
      If ii.ChangeType <> ChangeType.Create AndAlso ii.ChangeType <> ChangeType.ReadFlagChange AndAlso ii.Item() IsNot Nothing AndAlso TypeOf ii.Item Is Contact Then
        Try
          contact = ii.Item
        Catch ex As Exception
          theException = ex
        End Try
        If theException Is Nothing AndAlso contact IsNot Nothing Then
          For Each ext As ExtendedProperty In contact.ExtendedProperties
            If ext.PropertyDefinition.PropertySetId.HasValue AndAlso ext.PropertyDefinition.PropertySetId.Value.CompareTo(pccIdpropDef.PropertySetId.Value) = 0 Then
              If ext.Value IsNot Nothing Then
                changedContacts.Add(CType(ext.Value, String).Trim)
              End If
              Exit For
            End If
          Next
        End If
      End If
    Next
    newSyncState = changes.SyncState
    Return (changedContacts)

  End Function

  ''' <summary>
  ''' Creates a contact in the default Contacts folder from the given values, skipping empty ones,
  ''' and returns its Exchange UniqueId.
  ''' </summary>
  Public Function AddContact(whatPC_CADDIE_Id As String,
                             whatTitle As String,
                             whatGivenName As String,
                             whatInitials As String,
                             whatSurName As String,
                             whatBirthDay As Nullable(Of DateTime),
                             whatHomeStreet As String,
                             whatHomePostalCode As String,
                             whatHomeTown As String,
                             whatHomeCountry As String,
                             whatCompanyName As String,
                             whatDepartment As String,
                             whatPrimaryPhone As String,
                             whatPrimaryFax As String,
                             whatHomePhone As String,
                             whatMobilePhone As String,
                             whatCompanyPhone As String,
                             whatEmail1 As String,
                             whatEmail2 As String,
                             whatEmail3 As String,
                             whatBusinessStreet As String,
                             whatBusinessPO As String,
                             whatBusinessTown As String,
                             whatBusinessCountry As String,
                             whatBusinessPhone As String,
                             whatBusinessMobile As String,
                             whatBusinessFax As String,
                             whatBusinessWWW As String) As String
    Dim newContact As Contact
    Dim pccIdPropDef As ExtendedPropertyDefinition

    ' Most text values are turned from Nothing into empty strings and trimmed, so later Length
    ' tests are safe for them; the business values and the web address are used as given and must
    ' not be Nothing.
    If whatPC_CADDIE_Id Is Nothing Then whatPC_CADDIE_Id = ""
    If whatTitle Is Nothing Then whatTitle = ""
    whatTitle = whatTitle.Trim
    If whatGivenName Is Nothing Then whatGivenName = ""
    whatGivenName = whatGivenName.Trim
    If whatSurName Is Nothing Then whatSurName = ""
    whatSurName = whatSurName.Trim
    If whatHomeStreet Is Nothing Then whatHomeStreet = ""
    whatHomeStreet = whatHomeStreet.Trim
    If whatHomePostalCode Is Nothing Then whatHomePostalCode = ""
    whatHomePostalCode = whatHomePostalCode.Trim
    If whatHomeTown Is Nothing Then whatHomeTown = ""
    whatHomeTown = whatHomeTown.Trim
    If whatHomeCountry Is Nothing Then whatHomeCountry = ""
    whatHomeCountry = whatHomeCountry.Trim
    If whatCompanyName Is Nothing Then whatCompanyName = ""
    whatCompanyName = whatCompanyName.Trim
    If whatDepartment Is Nothing Then whatDepartment = ""
    whatDepartment = whatDepartment.Trim
    If whatInitials Is Nothing Then whatInitials = ""
    whatPC_CADDIE_Id = whatPC_CADDIE_Id.Trim
    whatInitials = whatInitials.Trim

    newContact = New Contact(prvService)

    newContact.JobTitle = whatTitle
    newContact.GivenName = whatGivenName
    newContact.Surname = whatSurName
    ' Files the contact as surname, then given name, then company, so a contact named Anna Berg at
    ' Acme files as Berg, Anna Acme.
    newContact.FileAsMapping = FileAsMapping.SurnameCommaGivenNameCompany
    newContact.Birthday = whatBirthDay
    newContact.CompanyName = whatCompanyName
    newContact.Department = whatDepartment
    newContact.Initials = whatInitials
    If whatPrimaryPhone Is Nothing Then whatPrimaryPhone = ""
    ' The Home entry is created only when at least one of its four parts is non-empty, so a
    ' contact without a home address gets no empty Home entry.
    If whatHomeStreet.Length > 0 OrElse
        whatHomePostalCode.Length > 0 OrElse
        whatHomeTown.Length > 0 OrElse whatHomeCountry.Length > 0 Then
      newContact.PhysicalAddresses.Item(PhysicalAddressKey.Home) = New PhysicalAddressEntry()
      If whatHomeStreet.Length > 0 Then
        newContact.PhysicalAddresses.Item(PhysicalAddressKey.Home).Street = whatHomeStreet
      End If
      If whatHomePostalCode.Length > 0 Then
        newContact.PhysicalAddresses.Item(PhysicalAddressKey.Home).PostalCode = whatHomePostalCode
      End If
      If whatHomeTown.Length > 0 Then
        newContact.PhysicalAddresses.Item(PhysicalAddressKey.Home).City = whatHomeTown
      End If
      If whatHomeCountry.Length > 0 Then
        newContact.PhysicalAddresses.Item(PhysicalAddressKey.Home).CountryOrRegion = whatHomeCountry
      End If
    End If

    ' The business parts are checked untrimmed, so a value of only spaces still creates a Business
    ' entry.
    If whatBusinessStreet.Length > 0 OrElse
        whatBusinessPO.Length > 0 OrElse
        whatBusinessTown.Length > 0 OrElse whatBusinessCountry.Length > 0 Then
      newContact.PhysicalAddresses.Item(PhysicalAddressKey.Business) = New PhysicalAddressEntry()
      If whatBusinessStreet.Length > 0 Then
        newContact.PhysicalAddresses.Item(PhysicalAddressKey.Business).Street = whatBusinessStreet
      End If
      If whatBusinessPO.Length > 0 Then
        newContact.PhysicalAddresses.Item(PhysicalAddressKey.Business).PostalCode = whatBusinessPO
      End If
      If whatBusinessTown.Length > 0 Then
        newContact.PhysicalAddresses.Item(PhysicalAddressKey.Business).City = whatBusinessTown
      End If
      If whatBusinessCountry.Length > 0 Then
        newContact.PhysicalAddresses.Item(PhysicalAddressKey.Business).CountryOrRegion = whatBusinessCountry
      End If
    End If
    whatPrimaryPhone = whatPrimaryPhone.Trim
    If whatPrimaryFax Is Nothing Then whatPrimaryFax = ""
    whatPrimaryFax = whatPrimaryFax.Trim
    If whatPrimaryPhone.Length > 0 Then
      newContact.PhoneNumbers.Item(PhoneNumberKey.PrimaryPhone) = whatPrimaryPhone
    End If
    If whatPrimaryFax.Length > 0 Then
      ' The primary fax is stored under the HomeFax key, the same key SaveContact writes.
      newContact.PhoneNumbers.Item(PhoneNumberKey.HomeFax) = whatPrimaryFax
    End If

    If whatHomePhone Is Nothing Then whatHomePhone = ""
    whatHomePhone = whatHomePhone.Trim
    If whatHomePhone.Length > 0 Then
      newContact.PhoneNumbers.Item(PhoneNumberKey.HomePhone) = whatHomePhone
    End If

    If whatMobilePhone Is Nothing Then whatMobilePhone = ""
    whatMobilePhone = whatMobilePhone.Trim
    If whatMobilePhone.Length > 0 Then
      newContact.PhoneNumbers.Item(PhoneNumberKey.MobilePhone) = whatMobilePhone
    End If

    If whatCompanyPhone Is Nothing Then whatCompanyPhone = ""
    whatCompanyPhone = whatCompanyPhone.Trim
    If whatCompanyPhone.Length > 0 Then
      newContact.PhoneNumbers.Item(PhoneNumberKey.CompanyMainPhone) = whatCompanyPhone
    End If

    If whatEmail1 Is Nothing Then whatEmail1 = ""
    whatEmail1 = whatEmail1.Trim
    If whatEmail1.Length > 0 Then
      ' Each e-mail value is wrapped in an EmailAddress built from the trimmed text.
      newContact.EmailAddresses.Item(EmailAddressKey.EmailAddress1) = New EmailAddress(whatEmail1)
    End If

    If whatEmail2 Is Nothing Then whatEmail2 = ""
    whatEmail2 = whatEmail2.Trim
    If whatEmail2.Length > 0 Then
      newContact.EmailAddresses.Item(EmailAddressKey.EmailAddress2) = New EmailAddress(whatEmail2)
    End If

    If whatEmail3 Is Nothing Then whatEmail3 = ""
    whatEmail3 = whatEmail3.Trim
    If whatEmail3.Length > 0 Then
      newContact.EmailAddresses.Item(EmailAddressKey.EmailAddress3) = New EmailAddress(whatEmail3)
    End If

    If whatBusinessPhone.Length > 0 Then
      newContact.PhoneNumbers.Item(PhoneNumberKey.BusinessPhone) = whatBusinessPhone
    End If

    If whatBusinessMobile.Length > 0 Then
      newContact.PhoneNumbers.Item(PhoneNumberKey.BusinessPhone2) = whatBusinessMobile
    End If
    If whatBusinessFax.Length > 0 Then
      newContact.PhoneNumbers.Item(PhoneNumberKey.BusinessFax) = whatBusinessFax
    End If

    If whatBusinessWWW.Length > 0 Then
      newContact.BusinessHomePage = whatBusinessWWW
    End If

    ' The contact is tagged only when an outside id is given, so an untagged contact can later be
    ' found by GetAllItemsFromFolder with PropertyUnset.
    If whatPC_CADDIE_Id.Length > 0 Then
      pccIdPropDef = GetGALTAFENIdPropDef()
      newContact.SetExtendedProperty(pccIdPropDef, whatPC_CADDIE_Id)
    End If
    ' Save without a folder stores the contact in the default Contacts folder, and its server id
    ' can be read only after this call.
    newContact.Save()
    Return (newContact.Id.UniqueId)

  End Function

  ''' <summary>
  ''' Builds a new definition on each call; definitions with the same set GUID, name and type
  ''' address the same named property, so these three values must stay unchanged or existing tags
  ''' stop matching.
  ''' </summary>
  Private Function GetGALTAFENIdPropDef() As ExtendedPropertyDefinition
    Dim pccIdPropDef As ExtendedPropertyDefinition
    Dim custGuid As System.Guid

    custGuid = New System.Guid(prvPropGuid)
    pccIdPropDef = New ExtendedPropertyDefinition(custGuid,
                                                  "PC_CADDIE_ID",
                                                  MapiPropertyType.String)
    Return (pccIdPropDef)
  End Function

  ''' <summary>
  ''' The copy check in GetNewAddedAppointments reads this definition. It must stay identical to the
  ''' one written by AddGaltaFenIdToAppointment.
  ''' </summary>
  Private Function GetOriginalExchangeIdPropDef() As ExtendedPropertyDefinition
    Dim origExcIdPropDef As ExtendedPropertyDefinition

    ' Takes its set GUID through the public getter, so the GUID code sees and this definition
    ' always agree.
    origExcIdPropDef = New ExtendedPropertyDefinition(
      GetOriginalExchangeIdPropGuid(),
      "ORIGINAL_EXCHANGE_ID",
      MapiPropertyType.String)
    Return (origExcIdPropDef)
  End Function

End Class
