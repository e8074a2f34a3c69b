// Part of the in-memory stand-in for the Exchange web services client library (see MailStore.cs):
// the items, contacts and appointments, and their fields.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Exchange.WebServices.Data
{
  public class Item
  {
    private ExchangeService service;

    internal Item(ExchangeService service, string itemClass)
    {
      this.service = service;
      ItemClass = itemClass;
      Categories = new StringList();
      ExtendedProperties = new ExtendedPropertyCollection();
    }

    public ItemId Id { get; internal set; }
    public FolderId ParentFolderId { get; internal set; }
    public string ItemClass { get; private set; }
    public string Subject { get; set; }
    public MessageBody Body { get; set; }
    public StringList Categories { get; private set; }
    public Importance Importance { get; set; }
    public Sensitivity Sensitivity { get; set; }
    public bool IsReminderSet { get; set; }
    public int ReminderMinutesBeforeStart { get; set; }
    public DateTime DateTimeCreated { get; internal set; }
    public DateTime LastModifiedTime { get; internal set; }
    public ExtendedPropertyCollection ExtendedProperties { get; private set; }

    public static Item Bind(ExchangeService service, ItemId id, PropertySet propertySet)
    {
      return service.Store.Bind(service, id);
    }

    internal static TItem Bind<TItem>(ExchangeService service, ItemId id) where TItem : Item
    {
      TItem item = service.Store.Bind(service, id) as TItem;
      if (item == null)
        throw new Exception("The item with id " + id.UniqueId + " is not of type " + typeof(TItem).Name + ".");
      return item;
    }

    public void SetExtendedProperty(ExtendedPropertyDefinition extendedPropertyDefinition, object value)
    {
      ExtendedProperties.Set(extendedPropertyDefinition, value);
    }

    public bool RemoveExtendedProperty(ExtendedPropertyDefinition extendedPropertyDefinition)
    {
      return ExtendedProperties.Remove(extendedPropertyDefinition);
    }

    internal void SaveTo(FolderId parentFolderId)
    {
      service.Store.Save(this, parentFolderId);
    }

    /// <summary>
    /// The conflict mode is ignored and the stored copy is always replaced, which is what
    /// AlwaysOverwrite, the only mode defined here, asks of the real library.
    /// </summary>
    public void Update(ConflictResolutionMode conflictResolutionMode)
    {
      service.Store.Update(this);
    }

    public void Delete(DeleteMode deleteMode)
    {
      service.Store.Delete(Id, deleteMode);
    }

    // A copy that shares nothing that can be changed with this item.
    internal Item CopyItem(ExchangeService owner)
    {
      Item copy = (Item)MemberwiseClone();
      copy.service = owner;
      copy.Categories = new StringList(Categories);
      copy.ExtendedProperties = new ExtendedPropertyCollection(ExtendedProperties);
      copy.CopyFields();
      return copy;
    }

    internal virtual void CopyFields()
    {
    }
  }

  public class Contact : Item
  {
    public Contact(ExchangeService service) : base(service, "IPM.Contact")
    {
      PhysicalAddresses = new DictionaryProperty<PhysicalAddressKey, PhysicalAddressEntry>();
      PhoneNumbers = new DictionaryProperty<PhoneNumberKey, string>();
      EmailAddresses = new DictionaryProperty<EmailAddressKey, EmailAddress>();
    }

    public string GivenName { get; set; }
    public string Initials { get; set; }
    public string Surname { get; set; }
    public string JobTitle { get; set; }
    public string CompanyName { get; set; }
    public string Department { get; set; }
    public string BusinessHomePage { get; set; }
    public DateTime? Birthday { get; set; }
    public FileAsMapping FileAsMapping { get; set; }
    public DictionaryProperty<PhysicalAddressKey, PhysicalAddressEntry> PhysicalAddresses { get; private set; }
    public DictionaryProperty<PhoneNumberKey, string> PhoneNumbers { get; private set; }
    public DictionaryProperty<EmailAddressKey, EmailAddress> EmailAddresses { get; private set; }

    public static new Contact Bind(ExchangeService service, ItemId id, PropertySet propertySet)
    {
      return Bind<Contact>(service, id);
    }

    // A new contact goes into the Contacts folder.
    public void Save()
    {
      SaveTo(new FolderId(WellKnownFolderName.Contacts));
    }

    internal override void CopyFields()
    {
      PhysicalAddresses = PhysicalAddresses.Copy(entry => entry.Copy());
      PhoneNumbers = PhoneNumbers.Copy(number => number);
      EmailAddresses = EmailAddresses.Copy(address => address);
    }
  }

  public class Appointment : Item
  {
    public Appointment(ExchangeService service) : base(service, "IPM.Appointment")
    {
      RequiredAttendees = new AttendeeCollection();
    }

    public DateTime Start { get; set; }
    public DateTime End { get; set; }
    public string Location { get; set; }
    public bool IsAllDayEvent { get; set; }
    public LegacyFreeBusyStatus LegacyFreeBusyStatus { get; set; }
    public AttendeeCollection RequiredAttendees { get; private set; }

    public TimeSpan Duration
    {
      get { return End - Start; }
    }

    public static new Appointment Bind(ExchangeService service, ItemId id, PropertySet propertySet)
    {
      return Bind<Appointment>(service, id);
    }

    public void Save(FolderId destinationFolderId, SendInvitationsMode sendInvitationsMode)
    {
      // The invitation mode is ignored and nobody is invited, as with SendToNone. The real call
      // also sends invitations under its other modes.
      SaveTo(destinationFolderId);
    }

    public void Update(ConflictResolutionMode conflictResolutionMode, SendInvitationsOrCancellationsMode sendInvitationsOrCancellationsMode)
    {
      // The invitations-or-cancellations mode is ignored here as well.
      Update(conflictResolutionMode);
    }

    public void Delete(DeleteMode deleteMode, SendCancellationsMode sendCancellationsMode)
    {
      // No cancellations are sent, because the mode is ignored.
      Delete(deleteMode);
    }

    internal override void CopyFields()
    {
      RequiredAttendees = new AttendeeCollection(RequiredAttendees);
    }
  }

  public class ItemId
  {
    public ItemId(string uniqueId)
    {
      UniqueId = uniqueId;
    }

    public string UniqueId { get; private set; }
  }

  public class MessageBody
  {
    public MessageBody(BodyType bodyType, string text)
    {
      BodyType = bodyType;
      Text = text;
    }

    public BodyType BodyType { get; private set; }
    public string Text { get; private set; }
  }

  public class StringList : List<string>
  {
    public StringList()
    {
    }

    internal StringList(IEnumerable<string> strings) : base(strings)
    {
    }
  }

  // The required attendees, by e-mail address.
  public class AttendeeCollection : List<string>
  {
    public AttendeeCollection()
    {
    }

    internal AttendeeCollection(IEnumerable<string> attendees) : base(attendees)
    {
    }
  }

  // A contact's entries by key: physical addresses, phone numbers, e-mail addresses.
  public class DictionaryProperty<TKey, TEntry>
  {
    private readonly Dictionary<TKey, TEntry> entries = new Dictionary<TKey, TEntry>();

    public bool Contains(TKey key)
    {
      return entries.ContainsKey(key);
    }

    public TEntry this[TKey key]
    {
      get { return entries[key]; }
      set { entries[key] = value; }
    }

    internal DictionaryProperty<TKey, TEntry> Copy(Func<TEntry, TEntry> copyEntry)
    {
      var copy = new DictionaryProperty<TKey, TEntry>();
      foreach (KeyValuePair<TKey, TEntry> entry in entries)
        copy.entries[entry.Key] = copyEntry(entry.Value);
      return copy;
    }
  }

  public class PhysicalAddressEntry
  {
    public string Street { get; set; }
    public string PostalCode { get; set; }
    public string City { get; set; }
    public string CountryOrRegion { get; set; }

    internal PhysicalAddressEntry Copy()
    {
      return (PhysicalAddressEntry)MemberwiseClone();
    }
  }

  public class EmailAddress
  {
    public EmailAddress(string smtpAddress)
    {
      Address = smtpAddress;
    }

    public string Address { get; private set; }

    public static implicit operator EmailAddress(string smtpAddress)
    {
      return new EmailAddress(smtpAddress);
    }
  }

  public class ExtendedPropertyDefinition : PropertyDefinitionBase
  {
    public ExtendedPropertyDefinition(Guid propertySetId, string name, MapiPropertyType mapiType)
    {
      PropertySetId = propertySetId;
      Name = name;
      MapiType = mapiType;
    }

    public Guid? PropertySetId { get; private set; }
    public string Name { get; private set; }
    public MapiPropertyType MapiType { get; private set; }

    internal bool Names(ExtendedPropertyDefinition other)
    {
      return PropertySetId == other.PropertySetId && Name == other.Name;
    }

    internal override object ValueOf(object owner)
    {
      Item item = owner as Item;
      ExtendedProperty property = item == null ? null : item.ExtendedProperties.Find(this);
      return property == null ? null : property.Value;
    }

    internal override bool ExistsOn(object owner)
    {
      Item item = owner as Item;
      return item != null && item.ExtendedProperties.Find(this) != null;
    }
  }

  public class ExtendedProperty
  {
    internal ExtendedProperty(ExtendedPropertyDefinition propertyDefinition, object value)
    {
      PropertyDefinition = propertyDefinition;
      Value = value;
    }

    public ExtendedPropertyDefinition PropertyDefinition { get; private set; }
    public object Value { get; set; }
  }

  public class ExtendedPropertyCollection : IEnumerable<ExtendedProperty>
  {
    private readonly List<ExtendedProperty> properties;

    internal ExtendedPropertyCollection()
    {
      properties = new List<ExtendedProperty>();
    }

    internal ExtendedPropertyCollection(ExtendedPropertyCollection other)
    {
      properties = other.properties.Select(p => new ExtendedProperty(p.PropertyDefinition, p.Value)).ToList();
    }

    internal ExtendedProperty Find(ExtendedPropertyDefinition definition)
    {
      return properties.FirstOrDefault(p => p.PropertyDefinition.Names(definition));
    }

    internal void Set(ExtendedPropertyDefinition definition, object value)
    {
      ExtendedProperty property = Find(definition);
      if (property == null)
        properties.Add(new ExtendedProperty(definition, value));
      else
        property.Value = value;
    }

    internal bool Remove(ExtendedPropertyDefinition definition)
    {
      return properties.Remove(Find(definition));
    }

    public IEnumerator<ExtendedProperty> GetEnumerator()
    {
      return properties.GetEnumerator();
    }

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
    {
      return GetEnumerator();
    }
  }

  /// <summary>
  /// Only String exists here, while the real MapiPropertyType has many more types.
  /// </summary>
  public enum MapiPropertyType { String }

  /// <summary>
  /// Only Text exists here, while the real BodyType also has HTML.
  /// </summary>
  public enum BodyType { Text }

  public enum FileAsMapping { SurnameCommaGivenNameCompany }

  public enum PhysicalAddressKey { Business, Home }

  public enum PhoneNumberKey { BusinessFax, BusinessPhone, BusinessPhone2, CompanyMainPhone, HomeFax, HomePhone, MobilePhone, PrimaryPhone }

  public enum EmailAddressKey { EmailAddress1, EmailAddress2, EmailAddress3 }

  public enum Importance { Low = 0, Normal = 1, High = 2 }

  public enum Sensitivity { Normal = 0, Personal = 1, Private = 2, Confidential = 3 }

  public enum LegacyFreeBusyStatus { Free = 0, Tentative = 1, Busy = 2, OOF = 3, WorkingElsewhere = 4, NoData = 5 }

  /// <summary>
  /// The real ConflictResolutionMode also has NeverOverwrite and AutoResolve.
  /// </summary>
  public enum ConflictResolutionMode { AlwaysOverwrite }

  /// <summary>
  /// The real DeleteMode also has SoftDelete.
  /// </summary>
  public enum DeleteMode { HardDelete, MoveToDeletedItems }

  /// <summary>
  /// The real SendInvitationsMode also has SendOnlyToAll and SendToAllAndSaveCopy.
  /// </summary>
  public enum SendInvitationsMode { SendToNone }

  public enum SendInvitationsOrCancellationsMode { SendToNone }

  public enum SendCancellationsMode { SendToNone }
}
