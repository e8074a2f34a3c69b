// Stand-in for the Exchange web services managed client library (assembly
// Microsoft.Exchange.WebServices, namespace Microsoft.Exchange.WebServices.Data), which no package
// registry here serves, together with the mail server it would talk to: every ExchangeService with
// the same Url and user name sees one mailbox, kept in memory for the life of the process. Only the
// types and members that 003_TCPIPCommUI calls are here. Credentials, proxy and version are kept
// and not checked: no sign-in service is rebuilt.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Net;

namespace Microsoft.Exchange.WebServices.Data
{
  // The mailbox itself. Every item and folder it hands out is a copy: changes reach it only through
  // Save, Update and Delete. Each folder keeps an ordered record of its item changes for
  // SyncFolderItems; a sync state names a point in that record.
  internal class MailStore
  {
    private static readonly Dictionary<string, MailStore> stores = new Dictionary<string, MailStore>(StringComparer.OrdinalIgnoreCase);
    private readonly List<Folder> folders = new List<Folder>();
    private readonly List<Item> items = new List<Item>();
    private readonly Dictionary<string, List<KeyValuePair<string, ChangeType>>> changeLogs = new Dictionary<string, List<KeyValuePair<string, ChangeType>>>();

    private MailStore()
    {
      foreach (WellKnownFolderName name in new[] { WellKnownFolderName.Inbox, WellKnownFolderName.Contacts, WellKnownFolderName.Calendar, WellKnownFolderName.DeletedItems, WellKnownFolderName.Drafts }) {
        Folder folder = name == WellKnownFolderName.Calendar ? new CalendarFolder(null) : new Folder(null);
        folder.DisplayName = name == WellKnownFolderName.DeletedItems ? "Deleted Items" : name.ToString();
        folder.WellKnownName = name;
        AddFolder(folder, null);
      }
    }

    internal static MailStore For(ExchangeService service)
    {
      NetworkCredential credential = service.Credentials as NetworkCredential;
      string key = service.Url + "|" + (credential == null ? "" : credential.UserName);
      lock (stores) {
        MailStore store;
        if (!stores.TryGetValue(key, out store))
          stores[key] = store = new MailStore();
        return store;
      }
    }

    private static string NewId()
    {
      return Guid.NewGuid().ToString("N");
    }

    private Folder FindFolder(FolderId id)
    {
      Folder folder = folders.FirstOrDefault(f => id.UniqueId != null ? f.Id.UniqueId == id.UniqueId : f.WellKnownName == id.FolderName);
      // A missing folder or item raises a plain Exception here, where the real library reports the
      // server's error as ServiceResponseException.
      if (folder == null)
        throw new Exception("The specified folder could not be found in the store.");
      return folder;
    }

    private Item FindItem(ItemId id)
    {
      Item item = items.FirstOrDefault(i => i.Id.UniqueId == id.UniqueId);
      if (item == null)
        throw new Exception("The specified object was not found in the store.");
      return item;
    }

    private void AddFolder(Folder folder, string parentId)
    {
      folder.Id = new FolderId(NewId());
      folder.ParentUniqueId = parentId;
      folders.Add(folder.CopyFolder(null));
      changeLogs[folder.Id.UniqueId] = new List<KeyValuePair<string, ChangeType>>();
    }

    private void Record(string folderId, string itemId, ChangeType change)
    {
      changeLogs[folderId].Add(new KeyValuePair<string, ChangeType>(itemId, change));
    }

    internal Folder BindFolder(ExchangeService service, FolderId id)
    {
      lock (this)
        return FindFolder(id).CopyFolder(service);
    }

    internal void SaveFolder(Folder folder, FolderId parentId)
    {
      lock (this)
        AddFolder(folder, FindFolder(parentId).Id.UniqueId);
    }

    internal FindFoldersResults FindFolders(ExchangeService service, FolderId parentId, SearchFilter filter, FolderView view)
    {
      lock (this) {
        var found = new List<Folder>();
        var parents = new List<string> { FindFolder(parentId).Id.UniqueId };
        for (int i = 0; i < parents.Count; i++) {
          foreach (Folder child in folders.Where(f => f.ParentUniqueId == parents[i])) {
            found.Add(child);
            if (view.Traversal == FolderTraversal.Deep)
              parents.Add(child.Id.UniqueId);
          }
        }
        found = found.Where(f => filter == null || filter.Matches(f)).ToList();
        return new FindFoldersResults(found.Count, found.Take(view.PageSize).Select(f => f.CopyFolder(service)).ToList());
      }
    }

    internal Item Bind(ExchangeService service, ItemId id)
    {
      lock (this)
        return FindItem(id).CopyItem(service);
    }

    internal FindItemsResults<Item> FindItems(ExchangeService service, FolderId folderId, SearchFilter filter, ItemView view)
    {
      lock (this) {
        string folder = FindFolder(folderId).Id.UniqueId;
        return new FindItemsResults<Item>(items.Where(i => i.ParentFolderId.UniqueId == folder && (filter == null || filter.Matches(i)))
                                               .Take(view.PageSize).Select(i => i.CopyItem(service)).ToList());
      }
    }

    internal void Save(Item item, FolderId folderId)
    {
      lock (this) {
        Folder folder = FindFolder(folderId);
        item.Id = new ItemId(NewId());
        item.ParentFolderId = folder.Id;
        item.DateTimeCreated = item.LastModifiedTime = DateTime.Now;
        items.Add(item.CopyItem(null));
        Record(folder.Id.UniqueId, item.Id.UniqueId, ChangeType.Create);
      }
    }

    internal void Update(Item item)
    {
      lock (this) {
        Item stored = FindItem(item.Id);
        item.ParentFolderId = stored.ParentFolderId;
        item.DateTimeCreated = stored.DateTimeCreated;
        item.LastModifiedTime = DateTime.Now;
        items[items.IndexOf(stored)] = item.CopyItem(null);
        Record(stored.ParentFolderId.UniqueId, item.Id.UniqueId, ChangeType.Update);
      }
    }

    internal void Delete(ItemId id, DeleteMode deleteMode)
    {
      lock (this) {
        Item stored = FindItem(id);
        Folder deletedItems = FindFolder(new FolderId(WellKnownFolderName.DeletedItems));
        Record(stored.ParentFolderId.UniqueId, id.UniqueId, ChangeType.Delete);
        if (deleteMode == DeleteMode.MoveToDeletedItems && stored.ParentFolderId.UniqueId != deletedItems.Id.UniqueId) {
          // The moved item keeps its id here, whereas Exchange gives an item a new id when it
          // moves to another folder.
          stored.ParentFolderId = deletedItems.Id;
          Record(deletedItems.Id.UniqueId, id.UniqueId, ChangeType.Create);
        }
        else {
          items.Remove(stored);
        }
      }
    }

    // Returns at most maxChanges changes after the point that syncState names ("" is the beginning),
    // one per item: created and changed is one Create, created and deleted is not reported, changed
    // and deleted is a Delete that carries only the item id.
    internal ChangeCollection<ItemChange> Sync(ExchangeService service, FolderId folderId, int maxChanges, string syncState)
    {
      lock (this) {
        string folder = FindFolder(folderId).Id.UniqueId;
        List<KeyValuePair<string, ChangeType>> log = changeLogs[folder];
        int point = 0;
        // The real sync state is an opaque string from the server. Here it is the folder id, a
        // colon and a position in that folder's change log, so "<folder id>:3" resumes at the
        // fourth logged change.
        if (!string.IsNullOrEmpty(syncState) &&
            (!syncState.StartsWith(folder + ":") || !int.TryParse(syncState.Substring(folder.Length + 1), out point) || point < 0 || point > log.Count))
          throw new Exception("The synchronization state data is invalid.");

        var order = new List<string>();
        var kinds = new Dictionary<string, ChangeType?>();
        for (; point < log.Count; point++) {
          string itemId = log[point].Key;
          ChangeType change = log[point].Value;
          if (!kinds.ContainsKey(itemId)) {
            // maxChanges is not range-checked. With 0, the first new item stops the loop, so
            // nothing is returned and MoreChangesAvailable is true if any change is pending. The
            // real call accepts only 1 to 512.
            if (order.Count == maxChanges)
              break;
            order.Add(itemId);
            kinds[itemId] = change;
          }
          else if (change == ChangeType.Delete) {
            kinds[itemId] = kinds[itemId] == ChangeType.Create ? (ChangeType?)null : ChangeType.Delete;
          }
        }

        var changes = new List<ItemChange>();
        foreach (string itemId in order) {
          ChangeType? kind = kinds[itemId];
          Item stored = items.FirstOrDefault(i => i.Id.UniqueId == itemId);
          if (kind == ChangeType.Delete)
            changes.Add(new ItemChange(ChangeType.Delete, null, new ItemId(itemId)));
          else if (kind.HasValue && stored != null)
            changes.Add(new ItemChange(kind.Value, stored.CopyItem(service), stored.Id));
        }
        return new ChangeCollection<ItemChange>(changes, folder + ":" + point, point < log.Count);
      }
    }
  }

  public class ExchangeService
  {
    public ExchangeService(ExchangeVersion requestedServerVersion)
    {
      RequestedServerVersion = requestedServerVersion;
    }

    public ExchangeVersion RequestedServerVersion { get; private set; }
    public Uri Url { get; set; }
    public bool UseDefaultCredentials { get; set; }
    public ICredentials Credentials { get; set; }
    public IWebProxy WebProxy { get; set; }

    internal MailStore Store
    {
      // An unset Url just becomes part of the store key here, while the real service refuses to
      // send any request until Url is set.
      get { return MailStore.For(this); }
    }

    public OofSettings GetUserOofSettings(string smtpAddress)
    {
      // Returns empty settings without asking any server, whereas the real call reads the user's
      // out-of-office state from the mailbox.
      return new OofSettings();
    }

    public FindItemsResults<Item> FindItems(FolderId parentFolderId, ItemView view)
    {
      return Store.FindItems(this, parentFolderId, null, view);
    }

    public FindItemsResults<Item> FindItems(FolderId parentFolderId, SearchFilter searchFilter, ItemView view)
    {
      return Store.FindItems(this, parentFolderId, searchFilter, view);
    }

    public FindFoldersResults FindFolders(FolderId parentFolderId, FolderView view)
    {
      return Store.FindFolders(this, parentFolderId, null, view);
    }

    public FindFoldersResults FindFolders(FolderId parentFolderId, SearchFilter searchFilter, FolderView view)
    {
      return Store.FindFolders(this, parentFolderId, searchFilter, view);
    }

    // The items handed out already hold every property, so there is nothing more to load.
    public void LoadPropertiesForItems(IEnumerable<Item> items, PropertySet propertySet)
    {
    }

    public ChangeCollection<ItemChange> SyncFolderItems(FolderId syncFolderId, PropertySet propertySet, IEnumerable<ItemId> ignoredItemIds,
                                                        int maxChangesReturned, SyncFolderItemsScope syncScope, string syncState)
    {
      // The property set, the ignored item ids and the scope go unused. The real call leaves
      // changes to the ignored items out of its result.
      return Store.Sync(this, syncFolderId, maxChangesReturned, syncState);
    }
  }

  public enum ExchangeVersion { Exchange2007_SP1 }

  public enum SyncFolderItemsScope { NormalItems }

  public enum ChangeType { Create, Update, Delete, ReadFlagChange }

  public class Mailbox
  {
    public Mailbox(string smtpAddress)
    {
      Address = smtpAddress;
    }

    public string Address { get; private set; }
  }

  public class OofSettings
  {
  }

  public class ItemChange
  {
    internal ItemChange(ChangeType changeType, Item item, ItemId itemId)
    {
      ChangeType = changeType;
      Item = item;
      ItemId = itemId;
    }

    public ChangeType ChangeType { get; private set; }
    public Item Item { get; private set; }
    public ItemId ItemId { get; private set; }
  }

  public class ChangeCollection<TChange> : ReadOnlyCollection<TChange>
  {
    internal ChangeCollection(IList<TChange> changes, string syncState, bool moreChangesAvailable) : base(changes)
    {
      SyncState = syncState;
      MoreChangesAvailable = moreChangesAvailable;
    }

    public string SyncState { get; private set; }
    // True when changes are left after SyncState: the next call with it reads them.
    public bool MoreChangesAvailable { get; private set; }
  }
}
