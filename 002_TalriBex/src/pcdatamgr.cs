/*
 * Copies handheld contacts, to-dos, memos and date book entries into one table of a local OLE DB
 * database. The constructor builds the connection from per-user registry settings. mapTable must
 * run first: it loads the named table into an in-memory DataSet that every add method searches and
 * edits. Each add method either updates the first row that matches the record or appends a new
 * row. updateTable then writes the pending changes back through the command builder.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Data.OleDb;
using Microsoft.Win32;
using PDStandardLib;

namespace TalriBex
{
	public class PCDataMgr : Sync
	{
		/// <summary>
		/// Later settings override earlier ones: the Jet file beside the executable is the default,
		/// a non-empty SqlServer value switches to SQL Server, and a non-empty LastDatabase value
		/// switches back to Jet with that file. If the subkey is missing, GetValue throws, the
		/// message box shows the exception, and conn stays null.
		/// </summary>
		public PCDataMgr()
		{
			try
			{
				RegistryKey regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(@"Software\BRITEREX\Settings\Options\Others");
				string strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + Application.StartupPath + "/briterex.mdb;User ID=Admin;Jet OLEDB:Database Password=<DB_PASSWORD>";
				if((string)(regKey.GetValue("SqlServer", "")) != "")
					strConnection = "Provider=sqloledb;Data Source=" + regKey.GetValue("SqlServer") + ";Initial Catalog=BRITEREX;User Id=" + regKey.GetValue("SqlUserName") + ";Password=" + regKey.GetValue("SqlPassword");
				if((string)(regKey.GetValue("LastDatabase", "")) != "")
					strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + regKey.GetValue("LastDatabase") + ";User ID=Admin;Jet OLEDB:Database Password=<DB_PASSWORD>";

				conn = new OleDbConnection(strConnection);
			}
			catch(Exception e)
			{
				MessageBox.Show(e.Message, e.GetType().ToString(), MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}

		}

		/// <summary>
		/// Values are Contacts = 1, Tasks = 2, Notes = 3, Events = 4, compared as integers against
		/// FLD_TYPE.
		/// </summary>
		private enum FolderTypes {Contacts=1, Tasks, Notes, Events};
		DataSet dataSet;
		OleDbConnection conn;
		/// <summary>
		/// The command builder is kept in a field so that dataAdapter has generated insert, update
		/// and delete commands when updateTable runs.
		/// </summary>
		OleDbCommandBuilder cb;
		OleDbDataAdapter dataAdapter;
		string tabName;

		/// <summary>
		/// Returns the table that mapTable loaded, so mapTable must be called before this is read.
		/// </summary>
		public DataTable MappedTable
		{
			get
			{
				return dataSet.Tables[tabName];
			}
		}

		/// <summary>
		/// Sends added and modified rows of the mapped table to the database in one pass.
		/// </summary>
		public void updateTable()
		{
			dataAdapter.Update(dataSet, tabName);
		}


		/// <summary>
		/// Starts a new DataSet on each call, so rows from an earlier call are dropped along with
		/// any changes not yet sent by updateTable.
		/// </summary>
		public void mapTable(string tabName)
		{
			try
			{
				this.tabName = tabName;
				dataSet = new DataSet();

				dataAdapter = new OleDbDataAdapter("select * from " + this.tabName, conn);
				cb = new OleDbCommandBuilder(dataAdapter);
				dataSet.Clear();
				dataAdapter.Fill(dataSet, this.tabName);
			}
			catch(Exception e)
			{
				MessageBox.Show(e.Message, e.GetType().ToString(), MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		}

		/// <summary>
		/// Returns the FLD_ID of the top-level protected folder of the given type. If no row
		/// matches, Read returns false and GetInt32 throws; the catch swallows that, so the method
		/// returns 0.
		/// </summary>
		private int getParentFolderID(FolderTypes folderType)
		{
			int parentFolderId = 0;
			string strQuery = "SELECT FLD_ID FROM Folders WHERE FLD_TYPE = " + (int)folderType + " and FLD_ParentID = 0 and FLD_Protected = 1";
			OleDbCommand command = new OleDbCommand(strQuery, conn);
			try
			{
				conn.Open();
				OleDbDataReader reader = command.ExecuteReader(CommandBehavior.CloseConnection);
				reader.Read();
				parentFolderId = reader.GetInt32(0);
			}
			catch (Exception e)
			{
				e.ToString();
			}
			finally
			{
				conn.Close();
			}
			return parentFolderId;
		}

		/// <summary>
		/// Scans the five label and number slots in order and returns the first non-null number
		/// whose label matches. It returns an empty string if none match.
		/// </summary>
		private string getPhone(PDAddressDbHHRecord hhAddrRec, EPDPhoneLabels phoneLabel)
		{
			EPDPhoneLabels[] labels = new EPDPhoneLabels[5] { hhAddrRec.PhoneLabel1, hhAddrRec.PhoneLabel2, hhAddrRec.PhoneLabel3, hhAddrRec.PhoneLabel4, hhAddrRec.PhoneLabel5};
			string[] numbers = new string[5] { hhAddrRec.Phone1, hhAddrRec.Phone2, hhAddrRec.Phone3, hhAddrRec.Phone4, hhAddrRec.Phone5};
			for(int i = 0; i < labels.Length; i++)
			{
				if(labels[i] == phoneLabel && numbers[i] != null)
					return numbers[i];
			}
			return "";
		}

		/// <summary>
		/// A row returned when nothing is found is detached, and callers must add it to the table
		/// themselves.
		/// </summary>
		private DataRow getRow(object[] targets)
		{
			DataRow retVal = dataSet.Tables[tabName].Rows.Find(targets);
			if(retVal == null)
				return dataSet.Tables[tabName].NewRow();
			return retVal;
		}

		/// <summary>
		/// Matches on last and first name, ignoring case, and returns the first hit. Otherwise it
		/// returns a detached new row and leaves isNew true.
		/// </summary>
		private DataRow getAddresRow(PDAddressDbHHRecord hhAddrRec, ref bool isNew)
		{
			for(int i = 0; i < dataSet.Tables[tabName].Rows.Count; i++)
			{
				DataRow row = dataSet.Tables[tabName].Rows[i];
				string lastName = getNotNullValue(row["CNT_LastName"], typeof(string)) as string;
				string firstName = getNotNullValue(row["CNT_FirstName"], typeof(string)) as string;
				if(lastName.ToUpper().Equals((hhAddrRec.LastName ?? "").ToUpper()) && firstName.ToUpper().Equals((hhAddrRec.FirstName ?? "").ToUpper()))
				{
					isNew = false;
					return row;
				}
			}
			return dataSet.Tables[tabName].NewRow();
		}

		/// <summary>
		/// Fields the handheld record lacks are set to blanks, zeros or fakeMinDate. This holds on
		/// a matched row too, so those columns are overwritten.
		/// </summary>
		public void addNewAddrRecFromHH(PDAddressDbHHRecord hhAddrRec)
		{
			bool isNew = true;
			DataRow row = getAddresRow(hhAddrRec, ref isNew);
			row["CNT_FolderID"] = getParentFolderID(FolderTypes.Contacts);
			row["CNT_CategoryID"] = 0;
			row["CNT_LastName"] = getNotNullValue(hhAddrRec.LastName, typeof(string));
			row["CNT_FirstName"] = getNotNullValue(hhAddrRec.FirstName, typeof(string));
			row["CNT_MI"] = "";
			row["CNT_Suffix"] = "";
			row["CNT_Dear"] = "";
			row["CNT_Address"]  = getNotNullValue(hhAddrRec.Address, typeof(string));
			row["CNT_City"] = getNotNullValue(hhAddrRec.City, typeof(string));
			row["CNT_State"] = getNotNullValue(hhAddrRec.State, typeof(string));
			row["CNT_Country"] = getNotNullValue(hhAddrRec.Country, typeof(string));
			row["CNT_PostalCode"] = getNotNullValue(hhAddrRec.ZipCode, typeof(string));
			row["CNT_Region"] = "";
			row["CNT_Phone"] = getPhone(hhAddrRec, EPDPhoneLabels.eHomePhone);
			row["CNT_MobilePhone"] = getPhone(hhAddrRec, EPDPhoneLabels.eMobile);
			// The e-mail address comes from the phone slot whose label is eEmail.
			row["CNT_Email"] = getPhone(hhAddrRec, EPDPhoneLabels.eEmail);
			row["CNT_URL"] = "";
			row["CNT_JobTitle"] = "";
			row["CNT_BirthDate"] = fakeMinDate;
			row["CNT_Anniversary"] = fakeMinDate;
			row["CNT_Company"] = getNotNullValue(hhAddrRec.Company, typeof(string));
			row["CNT_WorkAddress"] = "";
			row["CNT_WorkCity"] = "";
			row["CNT_WorkState"] = "";
			row["CNT_WorkCountry"] = "";
			row["CNT_WorkPostalCode"] = "";
			row["CNT_WorkRegion"] = "";
			row["CNT_WorkPhone"] = getPhone(hhAddrRec, EPDPhoneLabels.eWorkPhone); 
			row["CNT_WorkExtension"] = "";
			row["CNT_WorkFax"] = getPhone(hhAddrRec, EPDPhoneLabels.eFax);
			row["CNT_WorkEmail"] = "";
			row["CNT_WorkURL"] = "";
			row["CNT_WorkDepartment"] = "";
			row["CNT_WorkOffice"] = "";
			row["CNT_Profession"] = "";
			row["CNT_AssistantName"] = "";
			row["CNT_LastMeetingDate"] = fakeMinDate;
			row["CNT_ReferredBy"] = "";
			row["CNT_Notes"] = "";
			row["CNT_CustomField1"] = getNotNullValue(hhAddrRec.Custom1, typeof(string));
			row["CNT_CustomField2"] = getNotNullValue(hhAddrRec.Custom2, typeof(string));
			row["CNT_DateLastUpdate"] = fakeMinDate;
			row["CNT_DefaultPhone"] = 0;
			row["CNT_ContactListID"] = 0;
			row["CNT_ColorCodingID"] = 0;
			// A matched row is already in the table. Only a new row is added, since adding one row
			// twice throws.
			if(isNew)
				dataSet.Tables[tabName].Rows.Add(row);

		}
        
		/// <summary>
		/// True if any row's NOT_Text equals the memo text, ignoring case.
		/// </summary>
		private bool searchMemoRow(string memoText)
		{
			for(int i = 0; i < dataSet.Tables[tabName].Rows.Count; i++)
			{
				DataRow row = dataSet.Tables[tabName].Rows[i];
				string text = getNotNullValue(row["NOT_Text"], typeof(string)) as string;
				if(text.ToUpper().Equals(memoText.ToUpper()))
					return true;
			}
			return false;
		}

		public void addNewMemoRecFromHH(object hhMemoRec)
		{
			string memoText = "";
			Array ar = (Array)hhMemoRec;
			// GetUpperBound(0) is the last index, so all but the last element is copied. For a
			// 6-byte array, 5 bytes are copied.
			byte[] srcArray = new byte[ar.GetUpperBound(0)];
			Array.Copy(ar, srcArray, ar.GetUpperBound(0));
			for(int i = 0; i < srcArray.Length; i++)
				memoText += Convert.ToChar(srcArray[i]);
			// After this step every line break is CR LF. The duplicate check therefore compares
			// text in the form it is stored in.
			memoText = memoText.Replace("\n", "\r\n");
			if(searchMemoRow(memoText))
				return;

			DataRow row = dataSet.Tables[tabName].NewRow();
			row["NOT_FolderID"] = getParentFolderID(FolderTypes.Notes);
			row["NOT_CategoryID"] = 0;
			row["NOT_Text"] = memoText;
			row["NOT_DateLastUpdate"] = fakeMinDate;
			row["NOT_ColorCodingID"] = 0;
			// The title is the first line cut to 20 characters. "Shopping list\r\nmilk" gives
			// "Shopping list".
			memoText = memoText.Split('\r')[0];
			memoText = memoText.Split('\n')[0];
			if(memoText.Length <= 20)
				row["NOT_Title"] = memoText;
			else
				row["NOT_Title"] = memoText.Substring(0, 20);

			dataSet.Tables[tabName].Rows.Add(row);
		}

		private DataRow getTodoRow(PDTodoDbHHRecord hhTodoRec, ref bool isNew)
		{
			for(int i = 0; i < dataSet.Tables[tabName].Rows.Count; i++)
			{
				DataRow row = dataSet.Tables[tabName].Rows[i];
				// The handheld description and the row's text both pass through cropStr with the
				// same arguments, 0 and 20. The due dates must also pass equals.
				string name = getNotNullValue(hhTodoRec.Description, typeof(string)) as string;
				string text = getNotNullValue(row["TSK_Description"], typeof(string)) as string;
				DateTime dueDate = (DateTime)getNotNullValue(row["TSK_DueDate"], typeof(DateTime));
				cropStr(ref name, 0, 20);
				cropStr(ref text, 0, 20);
				DateTime newDueDate = (DateTime)getNotNullValue(hhTodoRec.DueDate, typeof(DateTime));
				if(text.ToUpper().Equals(name.ToUpper()) && equals(dueDate, newDueDate))
				{
					isNew = false;
					return row;
				}
			}
			return dataSet.Tables[tabName].NewRow();
		}

		public void addNewTodoRecFromHH(PDTodoDbHHRecord hhTodoRec)
		{
			bool isNew = true;
			DataRow row = getTodoRow(hhTodoRec, ref isNew);
			row["TSK_FolderID"] = getParentFolderID(FolderTypes.Tasks);
			row["TSK_RecurrenceID"] = 0;
			row["TSK_NotificationID"] = 0;
			row["TSK_CategoryID"] = 0;
			row["TSK_Priority"] = "";
			row["TSK_StatusID"] = 0;
			row["TSK_Description"] = getNotNullValue(hhTodoRec.Description, typeof(string));
			row["TSK_DueDate"] = getNotNullValue(hhTodoRec.DueDate, typeof(DateTime));
			row["TSK_StartDate"] = fakeMinDate;
			row["TSK_AssignedTo"] = "";
			// Any non-zero IsCompleted is stored as 100, and zero stays 0.
			row["TSK_Completed"] = hhTodoRec.IsCompleted == 0 ? 0 : 100;
			row["TSK_DateCompleted"] = fakeMinDate;
			row["TSK_DateLastUpdate"] = fakeMinDate;
			row["TSK_ColorCodingID"] = 0;
			// A null description goes through getNotNullValue, and a description longer than 20
			// characters is cut to its first 20.
			if(hhTodoRec.Description == null || hhTodoRec.Description.Length <= 20)
				row["TSK_Name"] = getNotNullValue(hhTodoRec.Description, typeof(string));
			else
				row["TSK_Name"] = hhTodoRec.Description.Substring(0, 20);

			if(isNew)
				dataSet.Tables[tabName].Rows.Add(row);
		}

		/// <summary>
		/// Matching uses the description alone, after both sides pass through cropStr, so start and
		/// end times never decide a match.
		/// </summary>
		private DataRow getDateBookRow(PDDateBookDbHHRecord hhDateBookRec, ref bool isNew)
		{
			for(int i = 0; i < dataSet.Tables[tabName].Rows.Count; i++)
			{
				DataRow row = dataSet.Tables[tabName].Rows[i];
				string desc = getNotNullValue(hhDateBookRec.Description, typeof(string)) as string;
				string text = getNotNullValue(row["EVE_Text"], typeof(string)) as string;
				cropStr(ref desc, 0, 20);
				cropStr(ref text, 0, 20);
				if(text.ToUpper().Equals(desc.ToUpper()))
				{
					isNew = false;
					return row;
				}
			}
			return dataSet.Tables[tabName].NewRow();
		}

		public void addNewDateBookRecFromHH(PDDateBookDbHHRecord hhDateBookRec)
		{
			bool isNew = true;
			DataRow row = getDateBookRow(hhDateBookRec, ref isNew);
			row["EVE_FolderID"] = getParentFolderID(FolderTypes.Events);
			row["EVE_ContactID"] = 0;
			row["EVE_CategoryID"] = 0;
			row["EVE_NotificationID"] = 0;
			row["EVE_RecurrenceID"] = 0;
			row["EVE_Text"] = getNotNullValue(hhDateBookRec.Description, typeof(string));
			row["EVE_Location"] = "";
			row["EVE_StartDate"] = getNotNullValue(hhDateBookRec.StartTime, typeof(DateTime));
			row["EVE_EndDate"] = getNotNullValue(hhDateBookRec.EndTime, typeof(DateTime));
			row["EVE_Reminder"] = 0;
			row["EVE_DateLastUpdate"] = fakeMinDate;
			row["EVE_Type"] = "";
			// The link id is set to -1 while the other ids are 0.
			row["EVE_LinkID"] = -1;
			row["EVE_ColorCodingID"] = 0;

			if(isNew)
				dataSet.Tables[tabName].Rows.Add(row);
		}
	}
}
