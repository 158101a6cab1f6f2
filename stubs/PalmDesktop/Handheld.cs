// Stand-in for the handheld (a Palm device) and the Palm desktop kit's record classes that read
// its databases (PDStandardLib). The handheld's databases are plain text files in the folder that
// the environment variable PALM_HANDHELD_DIR names: AddressDB.txt, MemoDB.txt, ToDoDB.txt and
// DatebookDB.txt (UTF-8). Each record is a block of Name=value lines, one block from the next
// parted by a blank line; the names are the record class's members (in MemoDB.txt: Text), a
// name given again adds a line to the value, dates read as yyyy-MM-dd HH:mm, and a name left
// out leaves the member empty: "" for text, as on a handheld (null for a date, or 0).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Text;

namespace PDStandardLib
{
	public enum EPDPhoneLabels { eWorkPhone, eHomePhone, eFax, eEmail, eMobile }

	public class PDAddressDbHHRecord
	{
		public string LastName, FirstName, Company, Address, City, State, ZipCode, Country, Custom1, Custom2;
		public string Phone1, Phone2, Phone3, Phone4, Phone5;
		public EPDPhoneLabels PhoneLabel1, PhoneLabel2, PhoneLabel3, PhoneLabel4, PhoneLabel5;
	}

	public class PDTodoDbHHRecord
	{
		public string Description;
		public DateTime? DueDate;
		public int IsCompleted;
	}

	public class PDDateBookDbHHRecord
	{
		public string Description;
		public DateTime StartTime, EndTime;
	}

	/// <summary>One database of the handheld, read record by record.</summary>
	public class PDHHDatabase
	{
		static List<Dictionary<string, string>> ReadBlocks(string dbName)
		{
			List<Dictionary<string, string>> blocks = new List<Dictionary<string, string>>();
			Dictionary<string, string> block = null;
			foreach (string line in File.ReadAllLines(Path.Combine(Environment.GetEnvironmentVariable("PALM_HANDHELD_DIR"), dbName + ".txt")))
			{
				if (line.Trim() == "")
				{
					block = null;
					continue;
				}
				if (block == null)
					blocks.Add(block = new Dictionary<string, string>());
				int i = line.IndexOf('=');
				string name = line.Substring(0, i), value = line.Substring(i + 1);
				block[name] = block.ContainsKey(name) ? block[name] + "\n" + value : value;
			}
			return blocks;
		}

		/// <summary>The records of an address, to-do or date book database.</summary>
		public static List<T> Read<T>(string dbName) where T : new()
		{
			List<T> records = new List<T>();
			foreach (Dictionary<string, string> block in ReadBlocks(dbName))
			{
				T rec = new T();
				foreach (FieldInfo field in typeof(T).GetFields())
					if (field.FieldType == typeof(string))
						field.SetValue(rec, "");
				foreach (KeyValuePair<string, string> pair in block)
				{
					FieldInfo field = typeof(T).GetField(pair.Key);
					Type type = Nullable.GetUnderlyingType(field.FieldType) ?? field.FieldType;
					field.SetValue(rec, type.IsEnum ? Enum.Parse(type, pair.Value) : Convert.ChangeType(pair.Value, type, CultureInfo.InvariantCulture));
				}
				records.Add(rec);
			}
			return records;
		}

		/// <summary>The memos as the handheld keeps them: one byte a character, lines parted by LF, then a 0 byte.</summary>
		public static List<byte[]> ReadMemos()
		{
			List<byte[]> records = new List<byte[]>();
			foreach (Dictionary<string, string> block in ReadBlocks("MemoDB"))
				records.Add(Encoding.GetEncoding(28591).GetBytes(block["Text"] + "\0"));
			return records;
		}
	}
}
