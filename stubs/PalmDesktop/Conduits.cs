// Stand-in for the Palm desktop kit's conduit manager (PDStandardLib) and HotSync utility
// (PDDirectLib). There is no HotSync manager here: conduit registrations are kept in the
// registry under HKCU\Software\PalmDesktop\Conduits\<creator ID>, where a user can read them back.
using System;
using System.Runtime.InteropServices;
using Microsoft.Win32;

namespace PDStandardLib
{
	public class PDConduitInfo
	{
		public string COMClassID;
		public int CreatorID;
		public string DeskTopDataDirectory;
		public string HandHeldDB;
		public string DeskTopDataFile;
		public string DisplayName;
		public int Priority;
	}

	public class PDCondMgr
	{
		/// <summary>The HRESULT raised when no conduit is registered under a creator ID.</summary>
		public const int ERR_NOT_REGISTERED = unchecked((int)0x80040200) + 8223;
		const string ROOT = @"Software\PalmDesktop\Conduits";

		/// <summary>The 4-character creator ID as one 32-bit number, 0 when it is invalid.</summary>
		public int StringToCreatorID(string creatorID)
		{
			if (creatorID == null || creatorID.Length != 4)
				return 0;
			int id = 0;
			foreach (char c in creatorID)
			{
				if (c < 32 || c > 126)
					return 0;
				id = (id << 8) | c;
			}
			return id;
		}

		public static string CreatorIDToString(int creatorID)
		{
			char[] chars = new char[4];
			for (int i = 0; i < 4; i++)
				chars[i] = (char)((creatorID >> (24 - 8 * i)) & 0xFF);
			return new string(chars);
		}

		public PDConduitInfo GetConduitInfo(int creatorID)
		{
			using (RegistryKey key = Registry.CurrentUser.OpenSubKey(ROOT + @"\" + CreatorIDToString(creatorID)))
			{
				if (key == null)
					throw new COMException("No conduit is registered under this creator ID.", ERR_NOT_REGISTERED);
				PDConduitInfo info = new PDConduitInfo();
				info.CreatorID = creatorID;
				info.COMClassID = (string)key.GetValue("COMClassID");
				info.DeskTopDataDirectory = (string)key.GetValue("DeskTopDataDirectory");
				info.HandHeldDB = (string)key.GetValue("HandHeldDB");
				info.DeskTopDataFile = (string)key.GetValue("DeskTopDataFile");
				info.DisplayName = (string)key.GetValue("DisplayName");
				info.Priority = (int)key.GetValue("Priority", 0);
				return info;
			}
		}

		public void UnregisterConduit(int creatorID)
		{
			GetConduitInfo(creatorID);
			Registry.CurrentUser.DeleteSubKeyTree(ROOT + @"\" + CreatorIDToString(creatorID));
		}

		public void RegisterConduit(PDConduitInfo info)
		{
			using (RegistryKey key = Registry.CurrentUser.CreateSubKey(ROOT + @"\" + CreatorIDToString(info.CreatorID)))
			{
				key.SetValue("COMClassID", info.COMClassID ?? "");
				key.SetValue("DeskTopDataDirectory", info.DeskTopDataDirectory ?? "");
				key.SetValue("HandHeldDB", info.HandHeldDB ?? "");
				key.SetValue("DeskTopDataFile", info.DeskTopDataFile ?? "");
				key.SetValue("DisplayName", info.DisplayName ?? "");
				key.SetValue("Priority", info.Priority);
			}
		}
	}
}

namespace PDDirectLib
{
	/// <summary>There is no HotSync manager to restart: the call succeeds and does nothing.</summary>
	public class PDHotSyncUtility
	{
		public int RestartHotSyncMgr(int flags)
		{
			return 0;
		}
	}
}
