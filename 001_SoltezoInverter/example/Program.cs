/*
 * Reads the definition file named as the only argument through INVInfoClass and prints what was
 * read. Exit code 2 means wrong usage, 1 means a failed read and 0 means success. After a good
 * read it prints each non-null public field of INVInfo by reflection, then one line per parameter
 * slot, then the Parameters entries.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;

namespace Soltezo.Inverter.Example
{
	/// <summary>
	/// Reads the inverter definition file named on the command line and prints what was read.
	/// </summary>
	internal static class Program
	{
		private static int Main(string[] args)
		{
			if (args.Length != 1) {
				Console.Error.WriteLine("usage: SoltezoInverter.Example.exe DEFINITION-FILE");
				return 2;
			}
			INVInfoClass info = new INVInfoClass(null);
			info.SetPath(args[0]);
			if (!info.Read()) {
				Console.WriteLine("Read: False");
				return 1;
			}
			Console.WriteLine("Read: True");
			Console.WriteLine("[Inverter]");
			foreach (FieldInfo field in typeof(INVInfoClass.INVInfoTbl).GetFields()) {
				object value = field.GetValue(info.INVInfo);
				// ParamInfo is skipped here because its slots are printed one by one below.
				if (value != null && field.Name != "ParamInfo") {
					Console.WriteLine("  {0} = {1}", field.Name, Show(value));
				}
			}
			// ParamInfo stays null when the file has no "[parameter]" header, so an empty array
			// stands in and no slot lines print.
			INVInfoClass.ParamInfoTbl[] parameters = info.INVInfo.ParamInfo ?? new INVInfoClass.ParamInfoTbl[0];
			for (int slot = 0; slot < parameters.Length; slot++) {
				// The address prints as at least four uppercase hex digits, so 26 gives $001A.
				Console.WriteLine("[parameter] {0}: {1} \"{2}\" address ${3:X4} size {4}", slot,
					parameters[slot].Identifier, parameters[slot].Name, parameters[slot].Address, parameters[slot].Size);
			}
			foreach (KeyValuePair<string, int> entry in info.Parameters) {
				Console.WriteLine("Parameters[{0}] = {1}", entry.Key, entry.Value);
			}
			return 0;
		}

		private static string Show(object value)
		{
			// Strings are tested first because a string is also IEnumerable and would otherwise
			// print character by character in braces.
			if (value is string) {
				return (string)value;
			}
			IEnumerable items = value as IEnumerable;
			if (items == null) {
				// The invariant culture makes 0.5 print as "0.5" on every locale.
				return Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
			}
			List<string> texts = new List<string>();
			foreach (object item in items) {
				// Nested collections recurse, so a list of "a" and "b" prints as {a, b}.
				texts.Add(Show(item));
			}
			return "{" + string.Join(", ", texts) + "}";
		}
	}
}
