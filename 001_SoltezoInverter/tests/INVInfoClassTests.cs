/*
 * Tests that INVInfoClass reads an inverter definition file into its INVInfo structure and
 * Parameters map, and that GlobalModule.GetKeyAndValue splits key=value lines. Each file-based
 * test goes through ReadText, which writes the text to a temporary file, points the class at it
 * and calls Read. The boolean Read returns reports whether every line parsed. The cases cover
 * section order, a missing file, malformed values, partly parsed hex, list splitting, repeated
 * condition lines and value:text pairs.
 */
using System;
using System.IO;
using System.Text;
using Xunit;

namespace Soltezo.Inverter.Tests
{
	public class INVInfoClassTests
	{
		/// <summary>
		/// A valid header that the other tests put in front of the lines under test, so each case
		/// isolates one line.
		/// </summary>
		private const string Inverter = "[Inverter]\r\nClass=SX\r\n";

		private static INVInfoClass ReadText(string text, out bool result)
		{
			string path = Path.GetTempFileName();
			// Encoding.Unicode writes UTF-16 with a byte-order mark, the encoding these tests give
			// to Read.
			File.WriteAllText(path, text, Encoding.Unicode);
			INVInfoClass info = new INVInfoClass(null);
			// SetPath has to come before Read; the file is deleted afterwards, so the returned
			// object holds only what was parsed.
			info.SetPath(path);
			result = info.Read();
			File.Delete(path);
			return info;
		}

		[Fact]
		public void ReadsBothSectionsInFileOrder()
		{
			bool result;
			// Lines that start with "!" are skipped, including "!Class=Other", so Class stays
			// "SX".
			INVInfoClass info = ReadText(
				"! comment\r\n[Inverter]\r\nClass=SX\r\n!Class=Other\r\nClassCode=12\r\nSFTModeSelect=$1A,2\r\n" +
				"PowerList=1:0.4kW,2:0.75kW\r\n" +
				"[parameter]\r\nIdentifier=A001\r\nName=Source\r\nAddress=$1200\r\nSize=2\r\nAccessType=ReadWrite\r\n" +
				"[parameter]\r\nIdentifier=A004\r\nName=Maximum\r\nAddress=$1203\r\nAccessType=readonly\r\n", out result);
			Assert.True(result);
			Assert.Equal("SX", info.INVInfo.InvClass);
			Assert.Equal(12, info.INVInfo.InvClassCode);
			// A leading "$" marks hex, so "$1A,2" gives address 0x1A and size 2.
			Assert.Equal(0x1Au, info.INVInfo.SFTAddress);
			Assert.Equal(2, info.INVInfo.SFTSize);
			Assert.Equal(new[] { 1, 2 }, info.INVInfo.PowerListCmb);
			Assert.Equal(2, info.INVInfo.ParamInfo.Length);
			Assert.Equal("A001", info.INVInfo.ParamInfo[0].Identifier);
			Assert.Equal(0x1200u, info.INVInfo.ParamInfo[0].Address);
			Assert.Equal(2, info.INVInfo.ParamInfo[0].Size);
			Assert.True(info.INVInfo.ParamInfo[0].Write);
			Assert.Equal("Maximum", info.INVInfo.ParamInfo[1].Name);
			// "ReadWrite" sets Write to true, while "readonly" leaves it false.
			Assert.False(info.INVInfo.ParamInfo[1].Write);
			// Parameters maps each Identifier to its index in ParamInfo, in file order.
			Assert.Equal(0, info.Parameters["A001"]);
			Assert.Equal(1, info.Parameters["A004"]);
		}

		[Fact]
		public void MissingFileReturnsFalseAndLeavesInfo()
		{
			INVInfoClass info = new INVInfoClass(null);
			info.SetPath(Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".inv"));
			Assert.False(info.Read());
			// On a missing file INVInfo keeps its defaults, with ParamAddrMin1 at 1, and
			// Parameters stays null.
			Assert.Null(info.INVInfo.InvClass);
			Assert.Equal(1u, info.INVInfo.ParamAddrMin1);
			Assert.Null(info.Parameters);
		}

		[Theory]
		[InlineData("[parameter]\r\nAccessType=Sometimes\r\n")]
		[InlineData("SFTModeSelect=$1A,2,3\r\n")]
		[InlineData("InputStatus=$10,2,$5\r\n")]
		[InlineData("SetFrequency=$1,2,2\r\n")]
		[InlineData("[parameter]\r\nAddress=$12G0\r\n")]
		[InlineData("[parameter]\r\nVisible=Maybe\r\n")]
		[InlineData("[parameter]\r\nSize=two\r\n")]
		[InlineData("[parameter]\r\nValueStrings=0:Off,On\r\n")]
		[InlineData("ClassCode=300\r\n")]
		public void MalformedValueReturnsFalse(string lines)
		{
			bool result;
			// A single bad value is enough to make Read return false, for example an extra field,
			// the non-hex digit G, or ClassCode=300.
			ReadText(Inverter + lines, out result);
			Assert.False(result);
		}

		[Fact]
		public void FailedHexParseKeepsDigitsReadSoFar()
		{
			bool result;
			INVInfoClass info = ReadText(Inverter + "TripPoint=$1AZ,2\r\n", out result);
			Assert.False(result);
			// TripPoint keeps the 0x1A read before the Z, but ResetAddress stays 0 on the same
			// input.
			Assert.Equal(0x1Au, info.INVInfo.TripPointAddress);
			info = ReadText(Inverter + "ResetAddress=$1AZ,2,0,$5,1\r\n", out result);
			Assert.False(result);
			Assert.Equal(0u, info.INVInfo.ResetAddress);
		}

		[Fact]
		public void ListsSplitAndEmptyValueKeepsEarlierList()
		{
			bool result;
			INVInfoClass info = ReadText(Inverter + "ModeSelect= A , B\r\nModeSelect=\r\nSFTTargetID= x , y \r\n", out result);
			Assert.True(result);
			Assert.Equal(new[] { "A", "B" }, info.INVInfo.ModeSelect);
			// ModeSelect items are trimmed and the empty second line keeps the earlier list;
			// SFTTargetID trims only the whole value, giving "x " and " y".
			Assert.Equal(new[] { "x ", " y" }, info.INVInfo.SFTTargetID);
		}

		[Fact]
		public void RepeatedConditionLinesAppendPerParameter()
		{
			bool result;
			INVInfoClass info = ReadText(Inverter +
				"[parameter]\r\nUnit=Hz\r\nUnit=A001,1,rpm\r\nMinCondition=A001,0,30\r\nMinCondition=A001,1,50\r\n" +
				"[parameter]\r\nMinCondition=A001,0,10\r\n", out result);
			Assert.True(result);
			INVInfoClass.ParamInfoTbl first = info.INVInfo.ParamInfo[0];
			Assert.Equal("Hz", first.Unit);
			// Unit keeps the plain value, while every Unit line is appended to UnitCondition.
			Assert.Equal(new[] { "Hz", "A001,1,rpm" }, first.UnitCondition);
			Assert.Equal(new[] { "A001,0,30", "A001,1,50" }, first.MinCondition);
			// MinConditionPart splits each condition at its commas.
			Assert.Equal(new[] { "A001", "1", "50" }, first.MinConditionPart[1].parts);
			Assert.Equal(new[] { "A001,0,10" }, info.INVInfo.ParamInfo[1].MinCondition);
		}

		[Fact]
		public void ValueTextPairsSplitIntoTwoLists()
		{
			bool result;
			INVInfoClass info = ReadText(Inverter +
				"InputStrings=0:Off,1:On\r\nInvTypeListName=16:SX-004L\r\n" +
				"[parameter]\r\nValueStrings=0:Keypad,2:Terminal\r\nValueHelp=0:Use the keypad\r\n", out result);
			Assert.True(result);
			// Each "value:text" pair is split at the colon into a number list and a text list;
			// InvTypeListName is indexed by the number, here 16.
			Assert.Equal(new[] { 0, 1 }, info.INVInfo.IValues);
			Assert.Equal(new[] { "Off", "On" }, info.INVInfo.IStrings);
			Assert.Equal("SX-004L", info.INVInfo.InvTypeListName[16]);
			Assert.Equal(new[] { 0, 2 }, info.INVInfo.ParamInfo[0].Values);
			Assert.Equal(new[] { "Keypad", "Terminal" }, info.INVInfo.ParamInfo[0].Strings);
			Assert.Equal(new[] { "Use the keypad" }, info.INVInfo.ParamInfo[0].ValueHelp);
		}

		[Fact]
		public void KeyAndValueNeedAnEqualsSign()
		{
			string key = "k", value = "v";
			Assert.False(GlobalModule.GetKeyAndValue("  ", ref key, ref value));
			Assert.False(GlobalModule.GetKeyAndValue("NoEquals", ref key, ref value));
			Assert.Equal("k", key);
			// The line is split at its first "=" without trimming, so the key is "Name " and the
			// value is " a=b ".
			Assert.True(GlobalModule.GetKeyAndValue("Name = a=b ", ref key, ref value));
			Assert.Equal("Name ", key);
			Assert.Equal(" a=b ", value);
		}
	}
}
