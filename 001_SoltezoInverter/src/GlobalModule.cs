using System;
using System.Collections.Generic;
using System.Globalization;

namespace Soltezo.Inverter
{
	/// <summary>
	/// Helpers that split and convert the text of the inverter definition file. Each returns
	/// false, rather than throwing, on text it cannot convert, and leaves its target as it was.
	/// </summary>
	internal static class GlobalModule
	{
		/// <summary>
		/// Splits "key=value" at the first "=". Blank lines and lines without "=" give false.
		/// Neither half is trimmed.
		/// </summary>
		internal static bool GetKeyAndValue(string line, ref string keyName, ref string keyValue)
		{
			int pos = line.IndexOf('=');
			if (pos < 0 || line.Trim().Length == 0) {
				return false;
			}
			keyName = line.Substring(0, pos);
			keyValue = line.Substring(pos + 1);
			return true;
		}

		internal static string TrimString(string text)
		{
			return text.Trim();
		}

		/// <summary>
		/// Splits a comma list into trimmed items. An empty value leaves the list as it was.
		/// </summary>
		internal static void GetValueToList(string keyValue, ref string[] list)
		{
			if (TrimString(keyValue).Length == 0) {
				return;
			}
			list = keyValue.Split(',');
			for (int idx = 0; idx < list.Length; idx++) {
				list[idx] = TrimString(list[idx]);
			}
		}

		/// <summary>
		/// Reads a comma list of "code:name" items into a table of names by code. An empty value
		/// leaves the table as it was; an item that is not such a pair throws.
		/// </summary>
		internal static void GetValueToDict(string keyValue, ref IDictionary<int, string> dict)
		{
			string[] items = null;
			GetValueToList(keyValue, ref items);
			if (items == null) {
				return;
			}
			dict = new Dictionary<int, string>();
			foreach (string item in items) {
				string[] pair = item.Split(new char[]{':'}, 2);
				dict[int.Parse(pair[0], CultureInfo.InvariantCulture)] = pair[1];
			}
		}

		/// <summary>
		/// Reads hex digits one by one into value. At the first other character, or on empty text,
		/// it returns false with the digits read so far in value; too many digits throw.
		/// </summary>
		internal static bool StrHexToInt(string text, ref int value)
		{
			if (text.Length == 0) {
				return false;
			}
			value = 0;
			foreach (char c in text) {
				int digit = Uri.IsHexDigit(c) ? Uri.FromHex(c) : -1;
				if (digit < 0) {
					return false;
				}
				value = checked(value * 16 + digit);
			}
			return true;
		}

		internal static bool StrToBool(string text, ref bool value)
		{
			bool parsed;
			if (!bool.TryParse(TrimString(text), out parsed)) {
				return false;
			}
			value = parsed;
			return true;
		}

		internal static bool StrToInt(string text, ref int value)
		{
			int parsed;
			if (!int.TryParse(TrimString(text), NumberStyles.Integer, CultureInfo.InvariantCulture, out parsed)) {
				return false;
			}
			value = parsed;
			return true;
		}
	}
}
