// Stands in for Microsoft Outlook's object model: the contact, distribution list, appointment, task and note items,
// held in memory for one process. Save() stores a new item in its kind's default folder.
using System;

namespace Outlook
{
    public abstract class OutlookItem
    {
        // Outlook's value for an unset date.
        internal static readonly DateTime None = new DateTime(4501, 1, 1);

        internal abstract OlDefaultFolders Folder { get; }
        public DateTime LastModificationTime { get; private set; } = None;

        public void Save()
        {
            LastModificationTime = DateTime.Now;
            var items = NameSpace.Default(Folder).Items.List;
            if (!items.Contains(this)) items.Add(this);
        }

        // Moves a saved item out of its kind's default folder into another folder.
        public object Move(MAPIFolder DestFldr)
        {
            // Only the item's kind's default folder is searched, so an item that was already moved
            // elsewhere also stays in its old folder after another Move, unlike Outlook, which
            // takes it out of whichever folder holds it.
            NameSpace.Default(Folder).Items.List.Remove(this);
            DestFldr.Items.List.Add(this);
            return this;
        }

        // Deletes a saved item from its kind's default folder.
        public void Delete() { NameSpace.Default(Folder).Items.List.Remove(this); }
    }

    public class ContactItem : OutlookItem
    {
        internal override OlDefaultFolders Folder { get { return OlDefaultFolders.olFolderContacts; } }
        public string FirstName { get; set; } = "";
        public string MiddleName { get; set; } = "";
        public string LastName { get; set; } = "";
        public string Suffix { get; set; } = "";
        public string Title { get; set; } = "";
        public string CompanyName { get; set; } = "";
        public string Department { get; set; } = "";
        public string OfficeLocation { get; set; } = "";
        public string JobTitle { get; set; } = "";
        public string Profession { get; set; } = "";
        public string AssistantName { get; set; } = "";
        public string ReferredBy { get; set; } = "";
        public string HomeAddressStreet { get; set; } = "";
        public string HomeAddressCity { get; set; } = "";
        public string HomeAddressState { get; set; } = "";
        public string HomeAddressPostalCode { get; set; } = "";
        public string HomeAddressCountry { get; set; } = "";
        public string BusinessAddressStreet { get; set; } = "";
        public string BusinessAddressCity { get; set; } = "";
        public string BusinessAddressState { get; set; } = "";
        public string BusinessAddressPostalCode { get; set; } = "";
        public string BusinessAddressCountry { get; set; } = "";
        public string PrimaryTelephoneNumber { get; set; } = "";
        public string HomeTelephoneNumber { get; set; } = "";
        public string MobileTelephoneNumber { get; set; } = "";
        public string BusinessTelephoneNumber { get; set; } = "";
        public string BusinessFaxNumber { get; set; } = "";
        public string Email1Address { get; set; } = "";
        public string Email2Address { get; set; } = "";
        public string PersonalHomePage { get; set; } = "";
        public string InternetFreeBusyAddress { get; set; } = "";
        public string Body { get; set; } = "";
        public DateTime Birthday { get; set; } = None;
        public DateTime Anniversary { get; set; } = None;
    }

    // A distribution list, kept in the contacts folder beside the contacts.
    public class DistListItem : OutlookItem
    {
        internal override OlDefaultFolders Folder { get { return OlDefaultFolders.olFolderContacts; } }
        public string DLName { get; set; } = "";
    }

    public class AppointmentItem : OutlookItem
    {
        internal override OlDefaultFolders Folder { get { return OlDefaultFolders.olFolderCalendar; } }
        public string Subject { get; set; } = "";
        public string Location { get; set; } = "";
        public DateTime Start { get; set; } = None;
        public DateTime End { get; set; } = None;
        public bool ReminderSet { get; set; }
        public int ReminderMinutesBeforeStart { get; set; }
    }

    public class TaskItem : OutlookItem
    {
        internal override OlDefaultFolders Folder { get { return OlDefaultFolders.olFolderTasks; } }
        public string Subject { get; set; } = "";
        public string Body { get; set; } = "";
        public DateTime StartDate { get; set; } = None;
        public DateTime DueDate { get; set; } = None;
        public DateTime DateCompleted { get; set; } = None;
        public int PercentComplete { get; set; }
        public OlImportance Importance { get; set; } = OlImportance.olImportanceNormal;
        public OlTaskStatus Status { get; set; } = OlTaskStatus.olTaskNotStarted;
        public string SchedulePlusPriority { get; set; } = "";
    }

    public class NoteItem : OutlookItem
    {
        internal override OlDefaultFolders Folder { get { return OlDefaultFolders.olFolderNotes; } }
        public string Body { get; set; } = "";

        // Read-only, as in Outlook: the first line of the body.
        public string Subject
        {
            get { int end = Body.IndexOfAny(new[] { '\r', '\n' }); return end < 0 ? Body : Body.Substring(0, end); }
        }
    }
}
