// Part of the in-memory stand-in for the Exchange web services client library (see MailStore.cs):
// folders, views, property sets and search filters.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Microsoft.Exchange.WebServices.Data
{
  public class Folder
  {
    private ExchangeService service;

    public Folder(ExchangeService service)
    {
      this.service = service;
    }

    public FolderId Id { get; internal set; }
    public string DisplayName { get; set; }
    internal string ParentUniqueId { get; set; }
    internal WellKnownFolderName? WellKnownName { get; set; }

    public static Folder Bind(ExchangeService service, FolderId id)
    {
      return service.Store.BindFolder(service, id);
    }

    public void Save(FolderId parentFolderId)
    {
      service.Store.SaveFolder(this, parentFolderId);
    }

    internal Folder CopyFolder(ExchangeService owner)
    {
      Folder copy = (Folder)MemberwiseClone();
      copy.service = owner;
      return copy;
    }
  }

  public class CalendarFolder : Folder
  {
    public CalendarFolder(ExchangeService service) : base(service)
    {
    }
  }

  public class FolderId
  {
    internal FolderId(string uniqueId)
    {
      UniqueId = uniqueId;
    }

    public FolderId(WellKnownFolderName folderName)
    {
      FolderName = folderName;
    }

    // The mailbox is that of the service: one user's mailbox is all there is.
    public FolderId(WellKnownFolderName folderName, Mailbox mailbox) : this(folderName)
    {
      Mailbox = mailbox;
    }

    public string UniqueId { get; private set; }
    public WellKnownFolderName? FolderName { get; private set; }
    public Mailbox Mailbox { get; private set; }

    public static implicit operator FolderId(WellKnownFolderName folderName)
    {
      return new FolderId(folderName);
    }
  }

  /// <summary>
  /// Only these five folders exist here, while the real WellKnownFolderName lists many more.
  /// </summary>
  public enum WellKnownFolderName { Inbox, Contacts, Calendar, DeletedItems, Drafts }

  public class FindItemsResults<TItem> : IEnumerable<TItem> where TItem : Item
  {
    internal FindItemsResults(IList<TItem> items)
    {
      Items = new Collection<TItem>(items);
    }

    /// <summary>
    /// Unlike the real results, these carry no TotalCount or MoreAvailable, so a caller cannot tell
    /// that PageSize cut the list short.
    /// </summary>
    public Collection<TItem> Items { get; private set; }

    public IEnumerator<TItem> GetEnumerator()
    {
      return Items.GetEnumerator();
    }

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
    {
      return GetEnumerator();
    }
  }

  public class FindFoldersResults : IEnumerable<Folder>
  {
    internal FindFoldersResults(int totalCount, IList<Folder> folders)
    {
      TotalCount = totalCount;
      Folders = new Collection<Folder>(folders);
    }

    public int TotalCount { get; private set; }
    public Collection<Folder> Folders { get; private set; }

    public IEnumerator<Folder> GetEnumerator()
    {
      return Folders.GetEnumerator();
    }

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
    {
      return GetEnumerator();
    }
  }

  public class ItemView
  {
    public ItemView(int pageSize)
    {
      PageSize = pageSize;
    }

    /// <summary>
    /// There is no Offset here, so every search returns the first PageSize matches, where the real
    /// views can page on by offset.
    /// </summary>
    public int PageSize { get; private set; }
    /// <summary>
    /// FindItems does not read Traversal here, and the real ItemTraversal also has SoftDeleted and
    /// Associated.
    /// </summary>
    public ItemTraversal Traversal { get; set; }
    public PropertySet PropertySet { get; set; }
  }

  public class FolderView
  {
    public FolderView(int pageSize)
    {
      PageSize = pageSize;
    }

    public int PageSize { get; private set; }
    public FolderTraversal Traversal { get; set; }
    public PropertySet PropertySet { get; set; }
  }

  public enum ItemTraversal { Shallow }

  public enum FolderTraversal { Shallow, Deep }

  public enum BasePropertySet { IdOnly, FirstClassProperties }

  // Which properties to load. The items handed out always hold all of them, so a set only records
  // what was asked for.
  public class PropertySet
  {
    public static readonly PropertySet IdOnly = new PropertySet(BasePropertySet.IdOnly);
    public static readonly PropertySet FirstClassProperties = new PropertySet(BasePropertySet.FirstClassProperties);
    private readonly List<PropertyDefinitionBase> additionalProperties = new List<PropertyDefinitionBase>();

    public PropertySet(BasePropertySet basePropertySet)
    {
      BasePropertySet = basePropertySet;
    }

    public PropertySet(PropertySet basedOn) : this(basedOn.BasePropertySet)
    {
      additionalProperties.AddRange(basedOn.additionalProperties);
      RequestedBodyType = basedOn.RequestedBodyType;
    }

    public BasePropertySet BasePropertySet { get; private set; }
    public BodyType? RequestedBodyType { get; set; }

    public void Add(PropertyDefinitionBase property)
    {
      additionalProperties.Add(property);
    }
  }

  public abstract class PropertyDefinitionBase
  {
    // The property's value on an item or folder, or null where it has none.
    internal abstract object ValueOf(object owner);

    internal virtual bool ExistsOn(object owner)
    {
      return ValueOf(owner) != null;
    }
  }

  public class PropertyDefinition : PropertyDefinitionBase
  {
    private readonly Func<object, object> read;

    internal PropertyDefinition(Func<object, object> read)
    {
      this.read = read;
    }

    internal override object ValueOf(object owner)
    {
      return read(owner);
    }
  }

  /// <summary>
  /// Only these properties can be read or searched on here, while the real schema classes define
  /// many more.
  /// </summary>
  public static class ItemSchema
  {
    public static readonly PropertyDefinition ItemClass = new PropertyDefinition(o => (o as Item)?.ItemClass);
    public static readonly PropertyDefinition DateTimeCreated = new PropertyDefinition(o => (o as Item)?.DateTimeCreated);
    public static readonly PropertyDefinition LastModifiedTime = new PropertyDefinition(o => (o as Item)?.LastModifiedTime);
  }

  public static class AppointmentSchema
  {
    public static readonly PropertyDefinition End = new PropertyDefinition(o => (o as Appointment)?.End);
  }

  public static class FolderSchema
  {
    public static readonly PropertyDefinition DisplayName = new PropertyDefinition(o => (o as Folder)?.DisplayName);
  }

  public enum LogicalOperator { And, Or }

  public abstract class SearchFilter
  {
    internal abstract bool Matches(object owner);

    // Strings compare ignoring case; a value that is missing or of another kind compares as null.
    private static int? Compare(object value, object other)
    {
      if (value is string && other is string)
        return string.Compare((string)value, (string)other, StringComparison.OrdinalIgnoreCase);
      if (value is IComparable && other != null && value.GetType() == other.GetType())
        return ((IComparable)value).CompareTo(other);
      return null;
    }

    public sealed class SearchFilterCollection : SearchFilter
    {
      private readonly List<SearchFilter> filters = new List<SearchFilter>();

      public SearchFilterCollection(LogicalOperator logicalOperator)
      {
        LogicalOperator = logicalOperator;
      }

      public LogicalOperator LogicalOperator { get; private set; }

      public int Count
      {
        get { return filters.Count; }
      }

      public void Add(SearchFilter searchFilter)
      {
        filters.Add(searchFilter);
      }

      internal override bool Matches(object owner)
      {
        return LogicalOperator == LogicalOperator.And ? filters.All(f => f.Matches(owner)) : filters.Any(f => f.Matches(owner));
      }
    }

    // A property's value compared with a given value; accepts says which outcomes of the comparison
    // match.
    public abstract class ValueComparisonFilter : SearchFilter
    {
      private readonly PropertyDefinitionBase property;
      private readonly object value;
      private readonly Func<int, bool> accepts;

      internal ValueComparisonFilter(PropertyDefinitionBase propertyDefinition, object value, Func<int, bool> accepts)
      {
        property = propertyDefinition;
        this.value = value;
        this.accepts = accepts;
      }

      internal override bool Matches(object owner)
      {
        int? comparison = Compare(property.ValueOf(owner), value);
        return comparison.HasValue && accepts(comparison.Value);
      }
    }

    public sealed class IsEqualTo : ValueComparisonFilter
    {
      public IsEqualTo(PropertyDefinitionBase propertyDefinition, object value) : base(propertyDefinition, value, comparison => comparison == 0)
      {
      }
    }

    public sealed class IsGreaterThan : ValueComparisonFilter
    {
      public IsGreaterThan(PropertyDefinitionBase propertyDefinition, object value) : base(propertyDefinition, value, comparison => comparison > 0)
      {
      }
    }

    public sealed class Exists : SearchFilter
    {
      private readonly PropertyDefinitionBase property;

      public Exists(PropertyDefinitionBase propertyDefinition)
      {
        property = propertyDefinition;
      }

      internal override bool Matches(object owner)
      {
        return property.ExistsOn(owner);
      }
    }

    public sealed class Not : SearchFilter
    {
      private readonly SearchFilter searchFilter;

      public Not(SearchFilter searchFilter)
      {
        this.searchFilter = searchFilter;
      }

      internal override bool Matches(object owner)
      {
        return !searchFilter.Matches(owner);
      }
    }
  }
}
