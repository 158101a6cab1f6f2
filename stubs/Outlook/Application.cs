// Stands in for Microsoft Outlook's object model (namespace Outlook, as its imported type library is named):
// the application, the MAPI namespace and its default folders, held in memory for one process.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Outlook
{
    public enum OlDefaultFolders { olFolderCalendar = 9, olFolderContacts = 10, olFolderNotes = 12, olFolderTasks = 13 }
    public enum OlItemType { olAppointmentItem = 1, olContactItem = 2, olTaskItem = 3, olNoteItem = 5, olDistributionListItem = 7 }
    public enum OlImportance { olImportanceLow = 0, olImportanceNormal = 1, olImportanceHigh = 2 }
    public enum OlTaskStatus { olTaskNotStarted = 0, olTaskInProgress = 1, olTaskComplete = 2, olTaskWaiting = 3, olTaskDeferred = 4 }

    // CreateObject("Outlook.Application") finds this class by its ProgId.
    [ProgId("Outlook.Application")]
    public class Application
    {
        static readonly NameSpace mapi = new NameSpace();

        public NameSpace GetNamespace(string Type) { return mapi; }

        // A new item belongs to no folder until it is saved.
        public object CreateItem(OlItemType ItemType)
        {
            switch (ItemType)
            {
                case OlItemType.olAppointmentItem: return new AppointmentItem();
                case OlItemType.olContactItem: return new ContactItem();
                case OlItemType.olTaskItem: return new TaskItem();
                case OlItemType.olNoteItem: return new NoteItem();
                case OlItemType.olDistributionListItem: return new DistListItem();
            }
            throw new ArgumentException("Unknown item type " + ItemType);
        }
    }

    public class ApplicationClass : Application { }

    // The one MAPI store, shared by every Application of the process.
    public class NameSpace
    {
        static readonly Dictionary<OlDefaultFolders, MAPIFolder> defaults = new Dictionary<OlDefaultFolders, MAPIFolder>();

        internal NameSpace() { }

        public MAPIFolder GetDefaultFolder(OlDefaultFolders FolderType) { return Default(FolderType); }

        internal static MAPIFolder Default(OlDefaultFolders folderType)
        {
            MAPIFolder folder;
            if (!defaults.TryGetValue(folderType, out folder)) defaults[folderType] = folder = new MAPIFolder();
            return folder;
        }
    }

    public class MAPIFolder
    {
        internal MAPIFolder() { }
        public Items Items { get; } = new Items();
        public Folders Folders { get; } = new Folders();
    }

    // Collections are 1-based, as in Outlook.
    public class Items : IEnumerable
    {
        internal readonly List<object> List = new List<object>();
        public int Count { get { return List.Count; } }
        public object Item(object Index) { return List[Convert.ToInt32(Index) - 1]; }
        public IEnumerator GetEnumerator() { return List.GetEnumerator(); }
    }

    public class Folders
    {
        readonly List<MAPIFolder> list = new List<MAPIFolder>();
        public int Count { get { return list.Count; } }
        public MAPIFolder Item(object Index) { return list[Convert.ToInt32(Index) - 1]; }
        public MAPIFolder Add(string Name) { var folder = new MAPIFolder(); list.Add(folder); return folder; }
    }
}
