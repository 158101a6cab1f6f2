using System;
using PDStandardLib;

namespace TalriBex
{
	/// <summary>
	/// The conduit's start, as HotSync runs it: copies the handheld's address book, memos, to-do
	/// list and date book into the database.
	/// </summary>
	public class Conduit
	{
		[STAThread]
		static void Main()
		{
			PCDataMgr mgr = new PCDataMgr();
			mgr.mapTable("Contacts");
			foreach(PDAddressDbHHRecord rec in PDHHDatabase.Read<PDAddressDbHHRecord>("AddressDB"))
				mgr.addNewAddrRecFromHH(rec);
			mgr.updateTable();
			mgr.mapTable("Notes");
			foreach(byte[] rec in PDHHDatabase.ReadMemos())
				mgr.addNewMemoRecFromHH(rec);
			mgr.updateTable();
			mgr.mapTable("Tasks");
			foreach(PDTodoDbHHRecord rec in PDHHDatabase.Read<PDTodoDbHHRecord>("ToDoDB"))
				mgr.addNewTodoRecFromHH(rec);
			mgr.updateTable();
			mgr.mapTable("Events");
			foreach(PDDateBookDbHHRecord rec in PDHHDatabase.Read<PDDateBookDbHHRecord>("DatebookDB"))
				mgr.addNewDateBookRecFromHH(rec);
			mgr.updateTable();
		}
	}
}
