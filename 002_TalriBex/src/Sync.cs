using System;

namespace TalriBex
{
	/// <summary>
	/// The base of the conduit's data managers: the library's "no date" and the null, crop and
	/// date helpers that PCDataMgr uses.
	/// </summary>
	public class Sync
	{
		protected DateTime fakeMinDate = DateTime.FromOADate(0);

		/// <summary>"" for a null or DBNull string, fakeMinDate for a null or DBNull DateTime, else the value.</summary>
		protected object getNotNullValue(object value, Type type)
		{
			if(value == null || value == DBNull.Value)
			{
				if(type == typeof(string))
					return "";
				if(type == typeof(DateTime))
					return fakeMinDate;
			}
			return value;
		}

		protected void cropStr(ref string s, int start, int length)
		{
			s = s.Substring(start, Math.Min(length, s.Length - start));
		}

		/// <summary>True when both dates fall on the same day.</summary>
		protected bool equals(DateTime a, DateTime b)
		{
			return a.Date == b.Date;
		}
	}
}
