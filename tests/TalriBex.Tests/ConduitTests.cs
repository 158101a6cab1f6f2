/*
 * Runs the conduit as a separate mono process against handheld text files in a temp folder and a
 * fresh copy of an empty database, then checks the rows it wrote through OLE DB. The constructor
 * prepares the database copy, the folder and the registry settings for each test, and Dispose
 * removes the files. Write builds the input files, Run starts and waits for the process, and Rows
 * reads the results back. The last test skips the process and calls the data manager directly.
 */
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;
using PDStandardLib;
using Xunit;

namespace TalriBex.Tests
{
	/// <summary>
	/// Runs the conduit (bin/TalriBex.exe under mono, as the README starts it) on handheld files in
	/// a temp folder and a copy of BRITEREXEmpty.mdb, then reads back the rows it wrote.
	/// </summary>
	public class ConduitTests : IDisposable
	{
		/// <summary>
		/// Goes three folders up from the test assembly's folder to reach the bin folder with the
		/// executable and the empty database.
		/// </summary>
		static readonly string BinDir = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(typeof(ConduitTests).Assembly.Location), "../../../bin"));
		/// <summary>
		/// GetTempFileName already creates an empty file for db, while the handheld folder name is
		/// only chosen here and created in the constructor.
		/// </summary>
		readonly string db = Path.GetTempFileName(), handheld = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

		public ConduitTests()
		{
			// Overwrite is required because db already exists as the empty temp file.
			File.Copy(Path.Combine(BinDir, "BRITEREXEmpty.mdb"), db, true);
			Directory.CreateDirectory(handheld);
			// Empty SQL server and credentials plus LastDatabase pointing at the copy; the second
			// test deletes two of these values to reach its fallback.
			using (RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\BRITEREX\Settings\Options\Others"))
			{
				key.SetValue("SqlServer", "");
				key.SetValue("SqlUserName", "");
				key.SetValue("SqlPassword", "");
				key.SetValue("LastDatabase", db);
			}
		}

		public void Dispose()
		{
			File.Delete(db);
			Directory.Delete(handheld, true);
		}

		void Write(string dbName, params string[] lines)
		{
			// One file per handheld database, named after it; the tests write Name=Value lines and
			// separate records with an empty line.
			File.WriteAllLines(Path.Combine(handheld, dbName + ".txt"), lines);
		}

		void Run()
		{
			ProcessStartInfo info = new ProcessStartInfo("mono", Path.Combine(BinDir, "TalriBex.exe"));
			info.UseShellExecute = false;
			// MONO_IOMAP=all lets mono map paths without regard to case or separator style;
			// PALM_HANDHELD_DIR points the conduit at the test folder.
			info.EnvironmentVariables["MONO_IOMAP"] = "all";
			info.EnvironmentVariables["PALM_HANDHELD_DIR"] = handheld;
			using (Process p = Process.Start(info))
			{
				// After a minute the process is killed before the assertion fails, so a hung
				// conduit does not outlive the test.
				bool exited = p.WaitForExit(60000);
				if (!exited)
					p.Kill();
				Assert.True(exited, "TalriBex.exe did not exit");
				Assert.Equal(0, p.ExitCode);
			}
		}

		/// <summary>The columns' values of the table's rows in the protected root folder of the type, one string a row.</summary>
		List<string> Rows(string table, int folderType, params string[] columns)
		{
			List<string> rows = new List<string>();
			OleDbConnection conn = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + db);
			conn.Open();
			// The folder column is named from the first column's four-character prefix, so
			// "CNT_LastName" gives CNT_FolderID, and the subquery must match exactly one protected
			// root folder.
			OleDbCommand command = new OleDbCommand("SELECT * FROM " + table + " WHERE " + columns[0].Substring(0, 4) + "FolderID = (SELECT FLD_ID FROM Folders WHERE FLD_TYPE = " + folderType + " AND FLD_ParentID = 0 AND FLD_Protected = 1) ORDER BY " + columns[0], conn);
			OleDbDataReader reader = command.ExecuteReader(System.Data.CommandBehavior.Default);
			while (reader.Read())
			{
				List<string> values = new List<string>();
				foreach (string column in columns)
					values.Add(reader[column] is DateTime ? ((DateTime)reader[column]).ToString("yyyy-MM-dd HH:mm") : reader[column].ToString());
				rows.Add(string.Join("|", values));
			}
			reader.Close();
			conn.Close();
			return rows;
		}

		[Fact]
		public void HotSyncCopiesTheHandheldAndASecondRunUpdatesTheSameRows()
		{
			// The record with only a company has no last name, so it sorts first; the phone labels
			// decide whether a value lands in CNT_Phone, CNT_Email or CNT_WorkPhone.
			Write("AddressDB", "LastName=Smith", "FirstName=Anna", "City=Boston", "Phone1=555-0101", "PhoneLabel1=eHomePhone", "Phone2=anna@example.com", "PhoneLabel2=eEmail", "",
				"LastName=Jones", "FirstName=Bob", "Company=Acme", "Phone1=555-0202", "PhoneLabel1=eWorkPhone", "",
				"Company=Globex", "Phone1=555-0303", "PhoneLabel1=eWorkPhone");
			Write("MemoDB", "Text=Shopping", "Text=milk", "", "Text=Call the garage about the car");
			Write("ToDoDB", "Description=Pay rent", "DueDate=2024-05-01 00:00", "", "Description=Water the plants");
			Write("DatebookDB", "Description=Dentist", "StartTime=2024-05-02 09:00", "EndTime=2024-05-02 10:00", "",
				"Description=Team meeting", "StartTime=2024-05-03 14:00", "EndTime=2024-05-03 15:00");
			Run();
			// A memo's first line becomes its title, cut to twenty characters, and its lines are
			// joined with CRLF in the text.
			string[] notes = { "Call the garage abou|Call the garage about the car", "Shopping|Shopping\r\nmilk" };
			Assert.Equal(new[] { "|||||555-0303|Globex", "Jones|Bob||||555-0202|Acme", "Smith|Anna|Boston|555-0101|anna@example.com||" },
				Rows("Contacts", 1, "CNT_LastName", "CNT_FirstName", "CNT_City", "CNT_Phone", "CNT_Email", "CNT_WorkPhone", "CNT_Company"));
			Assert.Equal(notes, Rows("Notes", 3, "NOT_Title", "NOT_Text"));
			// A task without a due date reads back as the database's zero date value.
			Assert.Equal(new[] { "Pay rent|2024-05-01 00:00|0", "Water the plants|1899-12-30 00:00|0" }, Rows("Tasks", 2, "TSK_Name", "TSK_DueDate", "TSK_Completed"));
			Assert.Equal(new[] { "Dentist|2024-05-02 09:00|2024-05-02 10:00", "Team meeting|2024-05-03 14:00|2024-05-03 15:00" },
				Rows("Events", 4, "EVE_Text", "EVE_StartDate", "EVE_EndDate"));

			// The same records changed on the handheld: the rows are updated, and the stored memos skipped.
			Write("AddressDB", "LastName=SMITH", "FirstName=anna", "City=Denver", "", "LastName=Jones", "FirstName=Bob", "Company=Acme", "",
				"Company=Globex", "Phone1=555-0303", "PhoneLabel1=eWorkPhone");
			// IsCompleted=1 reads back as 100 in TSK_Completed on the second run.
			Write("ToDoDB", "Description=Pay rent", "DueDate=2024-05-01 18:00", "IsCompleted=1", "", "Description=Water the plants");
			Write("DatebookDB", "Description=Dentist", "StartTime=2024-05-02 09:00", "EndTime=2024-05-02 10:30", "",
				"Description=Team meeting", "StartTime=2024-05-03 14:00", "EndTime=2024-05-03 15:00");
			// MemoDB keeps its earlier file, and the unchanged note rows show that the stored
			// memos were not added a second time.
			Run();
			// Still three contacts, so the changed-case record updated its row instead of adding
			// one; phones absent from the new records end up empty.
			Assert.Equal(new[] { "|||||555-0303|Globex", "Jones|Bob|||||Acme", "SMITH|anna|Denver||||" },
				Rows("Contacts", 1, "CNT_LastName", "CNT_FirstName", "CNT_City", "CNT_Phone", "CNT_Email", "CNT_WorkPhone", "CNT_Company"));
			Assert.Equal(notes, Rows("Notes", 3, "NOT_Title", "NOT_Text"));
			Assert.Equal(new[] { "Pay rent|2024-05-01 18:00|100", "Water the plants|1899-12-30 00:00|0" }, Rows("Tasks", 2, "TSK_Name", "TSK_DueDate", "TSK_Completed"));
			Assert.Equal(new[] { "Dentist|2024-05-02 09:00|2024-05-02 10:30", "Team meeting|2024-05-03 14:00|2024-05-03 15:00" },
				Rows("Events", 4, "EVE_Text", "EVE_StartDate", "EVE_EndDate"));
		}

		[Fact]
		public void WithoutADatabaseSettingTheConduitUsesBriterexMdbBesideIt()
		{
			string local = Path.Combine(BinDir, "briterex.mdb");
			// Places the prepared database beside the executable under the name the conduit falls
			// back to.
			File.Copy(db, local, true);
			using (RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\BRITEREX\Settings\Options\Others"))
			{
				key.DeleteValue("SqlServer");
				key.DeleteValue("LastDatabase");
			}
			Write("AddressDB");
			Write("MemoDB", "Text=Shopping");
			Write("ToDoDB");
			Write("DatebookDB");
			try
			{
				Run();
				// Copy the result back so Rows, which always reads db, sees what the conduit
				// wrote.
				File.Copy(local, db, true);
			}
			finally
			{
				// Removes the copy beside the executable even when Run fails.
				File.Delete(local);
			}
			Assert.Equal(new[] { "Shopping|Shopping" }, Rows("Notes", 3, "NOT_Title", "NOT_Text"));
		}

		/// <summary>A handheld record may leave its names or description unset (null).</summary>
		[Fact]
		public void RecordsWithoutNamesOrDescriptionSyncBesideOthers()
		{
			// Each table is mapped, filled and then written with updateTable before the next table
			// is mapped.
			PCDataMgr mgr = new PCDataMgr();
			mgr.mapTable("Contacts");
			mgr.addNewAddrRecFromHH(new PDAddressDbHHRecord { LastName = "Smith", FirstName = "Anna" });
			mgr.addNewAddrRecFromHH(new PDAddressDbHHRecord { Company = "Globex" });
			mgr.updateTable();
			mgr.mapTable("Tasks");
			mgr.addNewTodoRecFromHH(new PDTodoDbHHRecord { Description = "Pay rent" });
			mgr.addNewTodoRecFromHH(new PDTodoDbHHRecord());
			mgr.updateTable();
			mgr.mapTable("Events");
			mgr.addNewDateBookRecFromHH(new PDDateBookDbHHRecord { Description = "Dentist" });
			mgr.addNewDateBookRecFromHH(new PDDateBookDbHHRecord());
			mgr.updateTable();
			// Unset fields come back as empty strings, and those rows sort before the named ones.
			Assert.Equal(new[] { "||Globex", "Smith|Anna|" }, Rows("Contacts", 1, "CNT_LastName", "CNT_FirstName", "CNT_Company"));
			Assert.Equal(new[] { "", "Pay rent" }, Rows("Tasks", 2, "TSK_Name"));
			Assert.Equal(new[] { "", "Dentist" }, Rows("Events", 4, "EVE_Text"));
		}
	}
}
