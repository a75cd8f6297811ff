/*
 * Loads an inverter definition text file into the shared INVInfo structure. Read walks the file
 * line by line with a three-state section marker: lines before the "[Inverter]" header are
 * skipped, key=value lines after it fill the inverter-wide fields, and each "[parameter]" header
 * opens a new slot in INVInfo.ParamInfo that the key lines after it fill. GlobalModule helpers
 * split and convert the values, and list values are turned into paired value and string arrays by
 * GetCombinationList and GetVoltageCombinationList. After the last line MakeDictionary is called.
 * Any exception during parsing or dictionary building is logged and gives a false result, and the
 * fields already set stay in place.
 */
namespace Soltezo.Inverter {
	using System;
	using System.ComponentModel;
	using System.Diagnostics;
	using System.Drawing;
	using System.Windows.Forms;
	using System.IO;
	using System.Text;
	using Microsoft.VisualBasic;
	using Microsoft.VisualBasic.CompilerServices;

	#region <<< INV情報リード用クラス >>>

	/// <summary>INV情報読込用クラス</summary>
	/// <remarks>
	/// <para>INV情報ファイルからのデータ読込みを行うためのクラス定義を行う。</para>
	/// </remarks>
	public partial class INVInfoClass {
		// INV情報ファイルの読込み
		public bool Read()
		{
			// There is one counter for each repeatable condition key: DecimalPlaces, DefCondition,
			// DisplayDecimalPlaces, MaxCondition, MinCondition, Unit, UserCondition and
			// VisibleCondition. Each counter holds how many lines of that key the current
			// parameter block has stored, which is also the index the next line is written to.
			// Each is reset to 0 at every "[parameter]" header, so every block builds its own
			// arrays from scratch.
			int decimalPlacesCnt = 0;
			int defConditionCnt = 0;
			int dispDecimalPlacesCnt = 0;
			int maxConditionCnt = 0;
			int minConditionCnt = 0;
			int unitCnt = 0;
			int userConditionCnt = 0;
			int visibleConditionCnt = 0;
			// items holds the comma-separated pieces of the multi-part keys; values is used only
			// by PermissionValue.
			string[] items, values;
			string keyName, keyValue;
			// idx and lastIdx drive the per-item loops of TripPointToAddress and
			// TripPointToRegisterNo, and idx also drives the PermissionValue loop.
			int idx;
			int lastIdx;
			// Seed and result buffer for StrHexToInt. It is loaded from the target field with a
			// checked cast to int, so a stored value above int.MaxValue throws. The result goes
			// back through a checked uint cast, so a negative result raises OverflowException,
			// which the catch turns into a false return.
			int hexValue;
			bool parsed;
			// Parser state: 0 until the exact line "[Inverter]" is seen, 1 while reading
			// inverter-wide keys, and 2 from the first "[parameter]" onward. The state never goes
			// back, so inverter-wide keys placed after the first parameter header are not read as
			// inverter-wide keys.
			int section;
			int paramIdx;
			// 初期化
			section = 0;
			// paramIdx is the index of the current parameter slot and is valid only after the
			// first "[parameter]" header.
			paramIdx = 0;
			// ファイルが存在するかを確認する
			if (! System.IO.File.Exists(fpath)) {
				// A missing file is logged and reported as false before anything is opened, so
				// INVInfo is not touched in this case.
				SharedResource.trace.TraceEvent(System.Diagnostics.TraceEventType.Information,0,fpath+"isnot found.");
				return false;
			}
			// ファイルオープン
			StreamReader fileIn = null;
			// Everything from opening the file to MakeDictionary runs inside one try block. The
			// first exception from any conversion or helper, or any ApplicationException thrown
			// below, ends the whole read.
			try {
				// This StreamReader constructor decodes the file as UTF-16 little-endian unless a
				// byte order mark at the start names another encoding.
				fileIn = new System.IO.StreamReader(fpath, System.Text.Encoding.Unicode); // 引数はファイル名 
				//Get Unicode file
				// データの切れ目までループ
				string  strBuffer;
				// Lines are handled strictly in file order, and the order matters. A key line only
				// counts in the section that is active when it is read, and parameter keys always
				// write to the most recently opened slot.
				while (! (fileIn.EndOfStream)) {
					// １行よみこんで 
					strBuffer = fileIn.ReadLine();
					// !から入力された場合はコメントと判断し、読み飛ばす
					if (strBuffer.StartsWith("!")) {
						// A line counts as a comment only when "!" is its very first character.
						// The check runs before trimming, so an indented "  !" line is trimmed and
						// then parsed like any other line.
						keyName = "";
					} else {
						// 前後の空白を除去後 
						strBuffer = strBuffer.Trim(new char[]{' '});
						// セクションを読む
						if (section == 0) {
							// Header lines must match exactly and case-sensitively after only
							// space characters are trimmed from both ends. A tab or other
							// whitespace around "[Inverter]" prevents the match and keeps the
							// parser in state 0.
							if (strBuffer.Equals("[Inverter]")) {
								section = 1;
							}
						}
						// INVEXEセクションを読む
						else if (section == 1) {
							// The first "[parameter]" header replaces INVInfo.ParamInfo with a
							// fresh one-element array, which discards any slots left by an earlier
							// Read on the same object. It also switches to state 2 for the rest of
							// the file.
							if (strBuffer.Equals("[parameter]")) {
								// パラメータセクションの場合
								section = 2;
								paramIdx = 0;
								// INV情報配列の拡張
								INVInfo.ParamInfo = new INVInfoClass.ParamInfoTbl[paramIdx+1];
								// カウンター類の初期化
								defConditionCnt = 0;
								userConditionCnt = 0;
								minConditionCnt = 0;
								maxConditionCnt = 0;
								visibleConditionCnt = 0;
								unitCnt = 0;
								decimalPlacesCnt = 0;
								dispDecimalPlacesCnt = 0;
							} else {
								// キー名と値に分解する
								keyName = "";
								keyValue = "";
								// Lines that GetKeyAndValue cannot split into key and value are
								// ignored, and so are keys that match none of the names below. Key
								// names are compared exactly and case-sensitively after
								// TrimString.
								if (GlobalModule.GetKeyAndValue(strBuffer, ref keyName, ref keyValue)) {
									keyName = GlobalModule.TrimString(keyName);
									if (keyName.Equals("Class")) {
										INVInfo.InvClass = GlobalModule.TrimString(keyValue);
									} else if (keyName.Equals("ClassSub")) {
										INVInfo.InvClassSub = GlobalModule.TrimString(keyValue);
									} else if (keyName.Equals("ClassCode")) {
										// Conversions.ToByte throws for text that is not numeric
										// or lies outside 0–255, for example "300", and the catch
										// below then makes Read return false.
										INVInfo.InvClassCode = Conversions.ToByte(GlobalModule.TrimString(keyValue));
									} else if (keyName.Equals("RegionID")) {
										INVInfo.RegionID = GlobalModule.TrimString(keyValue);
									} else if (keyName.Equals("ModeSelect")) {
										// もし値がない場合は、上位項目として判断して無視する
										GlobalModule.GetValueToList(keyValue, ref INVInfo.ModeSelect);
									} else if (keyName.Equals("SpecialFlag")) {
										INVInfo.SpecialFlag = Conversions.ToBoolean(GlobalModule.TrimString(keyValue));
									} else if (keyName.Equals("InvTypeList")) {
										// もし値がない場合は、上位項目として判断して無視する
										GlobalModule.GetValueToList(keyValue, ref INVInfo.InvTypeList);
									} else if (keyName.Equals("InvTypeListName")) {
										// もし値がない場合は、上位項目として判断して無視する
										GlobalModule.GetValueToDict(keyValue, ref INVInfo.InvTypeListName);
									} else if (keyName.Equals("PowerList")) {
										// もし値がない場合は、上位項目として判断して無視する
										GlobalModule.GetValueToList(keyValue, ref INVInfo.PowerList);
										// The combination list is rebuilt right after each
										// PowerList line is stored, so it matches the PowerList
										// line read last.
										this.GetCombinationList(INVInfo.PowerList, ref INVInfo.PowerListCmb);
									} else if (keyName.Equals("VoltageList")) {
										// もし値がない場合は、上位項目として判断して無視する
										GlobalModule.GetValueToList(keyValue, ref INVInfo.VoltageList);
										// VoltageList is handled the same way.
										this.GetVoltageCombinationList(INVInfo.VoltageList, ref INVInfo.VoltageListCmb);
									} else if (keyName.Equals("TraceCycle")) {
										INVInfo.TraceCycle = Conversions.ToInteger(GlobalModule.TrimString(keyValue));
									} else if (keyName.Equals("DisplayArea")) {
										INVInfo.DisplayArea = Conversions.ToInteger(GlobalModule.TrimString(keyValue));
									} else if (keyName.Equals("TraceMax")) {
										// TraceMax, TraceMin and the other double fields here are
										// parsed with the invariant culture, so "." must be the
										// decimal separator whatever the machine's regional
										// settings are.
										INVInfo.TraceMax = double.Parse(GlobalModule.TrimString(keyValue), System.Globalization.CultureInfo.InvariantCulture);
									} else if (keyName.Equals("TraceMin")) {
										INVInfo.TraceMin = double.Parse(GlobalModule.TrimString(keyValue), System.Globalization.CultureInfo.InvariantCulture);
									} else if (keyName.Equals("SortCode")) {
										// もし値がない場合は、上位項目として判断して無視する
										GlobalModule.GetValueToList(keyValue, ref INVInfo.SortCodeList);
									} else if (keyName.Equals("InputCount")) {
										INVInfo.InputCount = Conversions.ToInteger(GlobalModule.TrimString(keyValue));
									} else if (keyName.Equals("OutputCount")) {
										INVInfo.OutputCount = Conversions.ToInteger(GlobalModule.TrimString(keyValue));
									} else if (keyName.Equals("SFTModeSelect")) {
										  // 3GX/MX用
										items = keyValue.Split(new char[]{','});
										if (! Information.IsNothing(items)) {
											// SFTModeSelect needs exactly two comma-separated
											// items: the address and the size byte. Any other
											// count, including a single value with no comma,
											// throws with the key name as the message.
											if (items.Length == 2) {
												// A leading "$" marks hexadecimal text, and
												// Strings.Mid(text, 2) drops that character before
												// StrHexToInt is called; the other branch passes the
												// whole item, since Mid from position 1 returns all
												// of it. Items are not trimmed here, so "$" must be
												// the item's first character.
												if (items[0].StartsWith("$")) {
													// 16進数の場合 
													hexValue = checked((int)INVInfo.SFTAddress);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[0], 2), ref hexValue);
													// The field is assigned before parsed is checked, so
													// on failure it holds whatever StrHexToInt left in
													// hexValue at the time the exception is thrown.
													INVInfo.SFTAddress = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												} else {
													// 10進数の場合 
													hexValue = checked((int)INVInfo.SFTAddress);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[0], 1), ref hexValue);
													INVInfo.SFTAddress = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												}
												// The size item goes through TrimString before
												// ToByte, so spaces around it are allowed, unlike
												// around the address item.
												INVInfo.SFTSize = Conversions.ToByte(GlobalModule.TrimString(items[1]));
											} else {
												throw (new System.ApplicationException(keyName));
											}
										} else {
											throw (new System.ApplicationException(keyName));
										}
									} else if (keyName.Equals("SFTTargetID")) {
										// Only the whole value passes through TrimString, so
										// spaces next to the commas stay in the items; for example
										// "A, B" gives "A" and " B".
										INVInfo.SFTTargetID = GlobalModule.TrimString(keyValue).Split(new char[]{','});
									} else if (keyName.Equals("SFTTargetCode")) {
										INVInfo.SFTTargetCode = double.Parse(GlobalModule.TrimString(keyValue), System.Globalization.CultureInfo.InvariantCulture);
									} else if (keyName.Equals("SoftLockParams")) {
										GlobalModule.GetValueToList(keyValue, ref INVInfo.SoftLockParams);
									} else if (keyName.Equals("InputStatus")) {
										// ローダブルテーブル情報の初期化処理を行う 
										// 値はアドレス、データサイズ、レジスタ番号（Modbus信号用・省略可）、コイル番号（Modbus信号用）
										items = keyValue.Split(new char[]{','});
										if (! Information.IsNothing(items)) {
											// InputStatus needs exactly four items in this order:
											// address, data size, register number and coil number.
											// Any other count throws, so the register item cannot
											// be left out of the list.
											if (items.Length == 4) {
												if (items[0].StartsWith("$")) {
													// 16進数の場合 
													hexValue = checked((int)INVInfo.InputAddress);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[0], 2), ref hexValue);
													INVInfo.InputAddress = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												} else {
													// 10進数の場合 
													hexValue = checked((int)INVInfo.InputAddress);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[0], 1), ref hexValue);
													INVInfo.InputAddress = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												}
												// ToByte on items[1] and ToUInteger on items[3] are
												// wrapped in TrimString, unlike the address and
												// register items, so spaces around these two values
												// are allowed.
												INVInfo.InputDataSize = Conversions.ToByte(GlobalModule.TrimString(items[1]));
												// 16進数表記がついていない場合は10進数表記
												if (items[2].StartsWith("$")) {
													hexValue = checked((int)INVInfo.InputRegisterNo);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[2], 2), ref hexValue);
													INVInfo.InputRegisterNo = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												} else {
													hexValue = checked((int)INVInfo.InputRegisterNo);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[2], 1), ref hexValue);
													INVInfo.InputRegisterNo = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												}
												INVInfo.InputCoilNo = Conversions.ToUInteger(GlobalModule.TrimString(items[3]));
											} else {
												throw (new System.ApplicationException(keyName));
											}
										} else {
											throw (new System.ApplicationException(keyName));
										}
									} else if (keyName.Equals("OutputStatus")) {
										// ローダブルテーブル情報の初期化処理を行う 
										// 値はアドレス、データサイズ、レジスタ番号（Modbus信号用・省略可）、コイル番号（Modbus信号用）
										items = keyValue.Split(new char[]{','});
										if (! Information.IsNothing(items)) {
											// OutputStatus uses the same four-item layout and
											// parsing as InputStatus and writes to the Output
											// fields.
											if (items.Length == 4) {
												if (items[0].StartsWith("$")) {
													// 16進数の場合 
													hexValue = checked((int)INVInfo.OutputAddress);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[0], 2), ref hexValue);
													INVInfo.OutputAddress = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												} else {
													// 10進数の場合 
													hexValue = checked((int)INVInfo.OutputAddress);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[0], 1), ref hexValue);
													INVInfo.OutputAddress = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												}
												INVInfo.OutputDataSize = Conversions.ToByte(GlobalModule.TrimString(items[1]));
												// 16進数表記がついていない場合は10進数表記
												if (items[2].StartsWith("$")) {
													hexValue = checked((int)INVInfo.OutputRegisterNo);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[2], 2), ref hexValue);
													INVInfo.OutputRegisterNo = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												} else {
													hexValue = checked((int)INVInfo.OutputRegisterNo);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[2], 1), ref hexValue);
													INVInfo.OutputRegisterNo = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												}
												INVInfo.OutputCoilNo = Conversions.ToUInteger(GlobalModule.TrimString(items[3]));
											} else {
												throw (new System.ApplicationException(keyName));
											}
										} else {
											throw (new System.ApplicationException(keyName));
										}
									} else if (keyName.Equals("InputTerminalItems")) {
										GlobalModule.GetValueToList(keyValue, ref INVInfo.InputTerminalItems);
									} else if (keyName.Equals("InputTerminals")) {
										GlobalModule.GetValueToList(keyValue, ref INVInfo.InputTerminals);
									} else if (keyName.Equals("InputStrings")) {
										GlobalModule.GetValueToList(keyValue, ref INVInfo.InputStrings);
										// InputStrings is stored as given and then split into
										// IValues and IStrings by GetCombinationList;
										// OutputStrings below does the same into OValues and
										// OStrings.
										this.GetCombinationList(INVInfo.InputStrings, ref INVInfo.IValues, ref INVInfo.IStrings);
									} else if (keyName.Equals("OutputTerminalItems")) {
										GlobalModule.GetValueToList(keyValue, ref INVInfo.OutputTerminalItems);
									} else if (keyName.Equals("OutputTerminals")) {
										GlobalModule.GetValueToList(keyValue, ref INVInfo.OutputTerminals);
									} else if (keyName.Equals("OutputStrings")) {
										GlobalModule.GetValueToList(keyValue, ref INVInfo.OutputStrings);
										this.GetCombinationList(INVInfo.OutputStrings, ref INVInfo.OValues, ref INVInfo.OStrings);
									} else if (keyName.Equals("RunStatus")) {
										// ローダブルテーブル情報の初期化処理を行う 値はアドレス、データサイズ、
										// Modbus通信用：Stop＝0時に出力するフラグ、Forward、Reverse＝１時に出力するフラグ、Reverse＝０時に出力するフラグ
										// レジスタ番号（ARIA・Modbus信号用・省略可）、コイル番号（Modbus信号用）
										items = keyValue.Split(new char[]{','});
										if (! Information.IsNothing(items)) {
											// 3G3JX対応
											if ((items.Length == 7) || (items.Length == 8)) {
												if (items[0].StartsWith("$")) {
													// 16進数の場合 
													hexValue = checked((int)INVInfo.RunAddress);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[0], 2), ref hexValue);
													INVInfo.RunAddress = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												} else {
													// 10進数の場合 
													hexValue = checked((int)INVInfo.RunAddress);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[0], 1), ref hexValue);
													INVInfo.RunAddress = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												}
												// The stop, forward and reverse codes each go
												// through Conversions.ToByte, so each must be
												// numeric text within 0–255, or the read ends with
												// false.
												INVInfo.RunDataSize = Conversions.ToByte(GlobalModule.TrimString(items[1]));
												INVInfo.StopCode = Conversions.ToByte(GlobalModule.TrimString(items[2]));
												INVInfo.RunFWCode = Conversions.ToByte(GlobalModule.TrimString(items[3]));
												INVInfo.RunRVCode = Conversions.ToByte(GlobalModule.TrimString(items[4]));
												// 16進数表記がついていない場合は10進数表記
												if (items[5].StartsWith("$")) {
													hexValue = checked((int)INVInfo.RunRegisterNo);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[5], 2), ref hexValue);
													INVInfo.RunRegisterNo = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												} else {
													hexValue = checked((int)INVInfo.RunRegisterNo);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[5], 1), ref hexValue);
													INVInfo.RunRegisterNo = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												}
												INVInfo.RunCoilNo = Conversions.ToUInteger(GlobalModule.TrimString(items[6]));
												if (items.Length == 8) {
													INVInfo.RunZeroSpeed = Conversions.ToByte(GlobalModule.TrimString(items[7]));
												}
											} else {
												throw (new System.ApplicationException(keyName));
											}
										} else {
											throw (new System.ApplicationException(keyName));
										}
									} else if (keyName.Equals("AlarmStatus")) {
										// ローダブルテーブル情報の初期化処理を行う 
										// 値はアドレス、データサイズ、アラームコードアドレス、レジスタ番号（Modbus信号用・省略可）、コイル番号（Modbus信号用）
										items = keyValue.Split(new char[]{','});
										if (! Information.IsNothing(items)) {
											// AlarmStatus needs five items: address, data size,
											// alarm code, register number and coil number. The
											// alarm code is converted by ToByte as plain number
											// text and is not checked for "$".
											if (items.Length == 5) {
												if (items[0].StartsWith("$")) {
													// 16進数の場合 
													hexValue = checked((int)INVInfo.AlarmAddress);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[0], 2), ref hexValue);
													INVInfo.AlarmAddress = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												} else {
													// 10進数の場合 
													hexValue = checked((int)INVInfo.AlarmAddress);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[0], 1), ref hexValue);
													INVInfo.AlarmAddress = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												}
												INVInfo.AlarmDataSize = Conversions.ToByte(GlobalModule.TrimString(items[1]));
												INVInfo.AlarmCode = Conversions.ToByte(GlobalModule.TrimString(items[2]));
												// 16進数表記がついていない場合は10進数表記
												if (items[3].StartsWith("$")) {
													hexValue = checked((int)INVInfo.AlarmRegisterNo);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[3], 2), ref hexValue);
													INVInfo.AlarmRegisterNo = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												} else {
													hexValue = checked((int)INVInfo.AlarmRegisterNo);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[3], 1), ref hexValue);
													INVInfo.AlarmRegisterNo = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												}
												INVInfo.AlarmCoilNo = Conversions.ToUInteger(GlobalModule.TrimString(items[4]));
											} else {
												throw (new System.ApplicationException(keyName));
											}
										} else {
											throw (new System.ApplicationException(keyName));
										}
									} else if (keyName.Equals("ResetAddress")) {
										// Unlike the other status keys, the whole value and the
										// first item are trimmed before the "$" test, so " $10,
										// ..." is still read as hexadecimal. items[3] is not
										// trimmed, so its "$" must come right after the comma.
										keyValue = GlobalModule.TrimString(keyValue);
										items = keyValue.Split(new char[]{','});
										if (! Information.IsNothing(items)) {
											if (items.Length == 5) {
												items[0] = GlobalModule.TrimString(items[0]);
												if (items[0].StartsWith("$")) {
													// 16進数の場合 
													hexValue = checked((int)INVInfo.ResetAddress);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[0], 2), ref hexValue);
													INVInfo.ResetAddress = checked((uint)hexValue);
													if (! parsed) {
														// On a failed parse ResetAddress is set to 0 before
														// the throw, so this field never keeps a partial
														// result. ResetRegisterNo below is handled the same
														// way.
														INVInfo.ResetAddress = 0;
														throw (new System.ApplicationException(keyName));
													}
												} else {
													// 10進数の場合 
													hexValue = checked((int)INVInfo.ResetAddress);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[0], 1), ref hexValue);
													INVInfo.ResetAddress = checked((uint)hexValue);
													if (! parsed) {
														INVInfo.ResetAddress = 0;
														throw (new System.ApplicationException(keyName));
													}
												}
												// ResetSize is an int and ResetData a long, so these
												// two accept wider ranges than the byte sizes used
												// by the other status keys.
												INVInfo.ResetSize = Conversions.ToInteger(GlobalModule.TrimString(items[1]));
												INVInfo.ResetData = Conversions.ToLong(GlobalModule.TrimString(items[2]));
												// 16進数表記がついていない場合は10進数表記
												if (items[3].StartsWith("$")) {
													hexValue = checked((int)INVInfo.ResetRegisterNo);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[3], 2), ref hexValue);
													INVInfo.ResetRegisterNo = checked((uint)hexValue);
													if (! parsed) {
														INVInfo.ResetRegisterNo = 0;
														throw (new System.ApplicationException(keyName));
													}
												} else {
													hexValue = checked((int)INVInfo.ResetRegisterNo);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[3], 1), ref hexValue);
													INVInfo.ResetRegisterNo = checked((uint)hexValue);
													if (! parsed) {
														INVInfo.ResetRegisterNo = 0;
														throw (new System.ApplicationException(keyName));
													}
												}
												INVInfo.ResetCoilNo = Conversions.ToUInteger(GlobalModule.TrimString(items[4]));
											} else {
												throw (new System.ApplicationException(keyName));
											}
										} else {
											throw (new System.ApplicationException(keyName));
										}
									} else if (keyName.Equals("EndianFlag")) {
										// エンディアンフラグの有無
										if (! (GlobalModule.StrToBool(keyValue, ref INVInfo.EndianFlag))) {
											// StrToBool reports failure by returning false, and
											// the throw then stops the read.
											throw (new System.ApplicationException(keyName));
										}
									} else if (keyName.Equals("TripPoint")) {
										// トリップポイント情報
										items = keyValue.Split(new char[]{','});
										if (! Information.IsNothing(items)) {
											if (items.Length == 2) {
												// 16進数表記がついていない場合は10進数表記
												if (items[0].StartsWith("$")) {
													hexValue = checked((int)INVInfo.TripPointAddress);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[0], 2), ref hexValue);
													INVInfo.TripPointAddress = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												} else {
													hexValue = checked((int)INVInfo.TripPointAddress);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[0], 1), ref hexValue);
													INVInfo.TripPointAddress = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												}
												INVInfo.TripPointSize = Conversions.ToByte(GlobalModule.TrimString(items[1]));
											} else {
												throw (new System.ApplicationException(keyName));
											}
										} else {
											throw (new System.ApplicationException(keyName));
										}
									} else if (keyName.Equals("TripPointID")) {
										INVInfo.TripPointID = GlobalModule.TrimString(keyValue);
									} else if (keyName.Equals("TripID")) {
										// TripID is split like SFTTargetID: the whole value is
										// trimmed, but the single items are not.
										INVInfo.TripID = GlobalModule.TrimString(keyValue).Split(new char[]{','});
									} else if (keyName.Equals("AddressPartition")) {
										// The value is trimmed first, so a leading "$" is found
										// even with spaces before it.
										keyValue = GlobalModule.TrimString(keyValue);
										// 16進数表記がついていない場合は10進数表記
										if (keyValue.StartsWith("$")) {
											hexValue = checked((int)INVInfo.AddressPartition);
											parsed = GlobalModule.StrHexToInt(Strings.Mid(keyValue, 2), ref hexValue);
											INVInfo.AddressPartition = checked((uint)hexValue);
											if (! parsed) {
												throw (new System.ApplicationException(keyName));
											}
										} else {
											hexValue = checked((int)INVInfo.AddressPartition);
											parsed = GlobalModule.StrHexToInt(Strings.Mid(keyValue, 1), ref hexValue);
											INVInfo.AddressPartition = checked((uint)hexValue);
											if (! parsed) {
												throw (new System.ApplicationException(keyName));
											}
										}
									} else if (keyName.Equals("SetFrequency")) {
										// 設定周波数のアドレス、データサイズ、小数点以下桁数、最小値、最大値
										// 名称の場合は、その名称で設定周波数にアクセスする
										items = keyValue.Split(new char[]{','});
										if (! Information.IsNothing(items)) {
											// One item selects access by name: the name is stored
											// and the numeric fields are set to zero. Five items
											// select access by register: the name is set to null,
											// and the register, size, decimal places, minimum and
											// maximum are read in that order. For example
											// "$1F,2,2,0,60" passes "1F" to StrHexToInt and stores
											// size 2, two decimal places, minimum 0 and maximum
											// 60. Any other item count throws.
											if (items.Length == 1) {
												INVInfo.SetFrequencyName = GlobalModule.TrimString(items[0]);
												INVInfo.SetFrequencyRegisterNo = 0;
												INVInfo.SetFrequencySize = 0;
												INVInfo.SetFrequencyDecimalPlaces = 0;
												INVInfo.SetFrequencyMinValue = 0;
												INVInfo.SetFrequencyMaxValue = 0;
											} else if (items.Length == 5) {
												INVInfo.SetFrequencyName = null;
												// 16進数表記がついていない場合は10進数表記
												if (items[0].StartsWith("$")) {
													hexValue = checked((int)INVInfo.SetFrequencyRegisterNo);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[0], 2), ref hexValue);
													INVInfo.SetFrequencyRegisterNo = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												} else {
													hexValue = checked((int)INVInfo.SetFrequencyRegisterNo);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[0], 1), ref hexValue);
													INVInfo.SetFrequencyRegisterNo = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												}
												// StrToInt writes straight into the field through
												// ref, and a false return stops the read. The
												// minimum and maximum below are parsed from the
												// untrimmed items, which double.Parse allows because
												// it accepts surrounding whitespace.
												if (! (GlobalModule.StrToInt(items[1], ref INVInfo.SetFrequencySize))) {
													throw (new System.ApplicationException(keyName));
												}
												if (! (GlobalModule.StrToInt(items[2], ref INVInfo.SetFrequencyDecimalPlaces))) {
													throw (new System.ApplicationException(keyName));
												}
												INVInfo.SetFrequencyMinValue = double.Parse(items[3], System.Globalization.CultureInfo.InvariantCulture);
												INVInfo.SetFrequencyMaxValue = double.Parse(items[4], System.Globalization.CultureInfo.InvariantCulture);
											} else {
												throw (new System.ApplicationException(keyName));
											}
										} else {
											throw (new System.ApplicationException(keyName));
										}
									} else if (keyName.Equals("AdditionalConnectingCondition")) {
										// 追加の接続条件
										GlobalModule.GetValueToList(keyValue, ref INVInfo.AdditionalConnectingCondition);
									} else if (keyName.Equals("ConnectingInhibitMessage")) {
										// 追加の接続条件を満たさなかった場合に表示するメッセージ
										GlobalModule.GetValueToList(keyValue, ref INVInfo.ConnectingInhibitMessage);
									} else if (keyName.Equals("HelpForUse")) {
										// コード毎の使い方説明メッセージ
										INVInfo.HelpForUse = keyValue;
									} else if (keyName.Equals("ClassID")) {
										// 分類ID
										INVInfo.InvClassID = keyValue;
									}
								}
							}
						}
						// パラメータセクションを読む
						else if (section == 2) {
							// In state 2 only "[parameter]" counts as a header. Any other
							// bracketed line, including a repeated "[Inverter]", goes to the key
							// parser like a normal line.
							if (strBuffer.Equals("[parameter]")) {
								// INV情報配列の拡張
								paramIdx += 1;
								// Each later header grows the array by one and keeps the slots
								// already filled. With three headers the array has length 3 and
								// paramIdx ends at 2. Every header copies the whole array, so the
								// copying cost rises with the square of the parameter count.
								INVInfo.ParamInfo = (INVInfoClass.ParamInfoTbl[])Utils.CopyArray(INVInfo.ParamInfo, new INVInfoClass.ParamInfoTbl[paramIdx+1]);
								// カウンター類の初期化
								defConditionCnt = 0;
								userConditionCnt = 0;
								minConditionCnt = 0;
								maxConditionCnt = 0;
								visibleConditionCnt = 0;
								unitCnt = 0;
								decimalPlacesCnt = 0;
								dispDecimalPlacesCnt = 0;
								// Slots added here get Scale set to 0 before their keys are read,
								// so such a block without a Scale line keeps 0.
								INVInfo.ParamInfo[paramIdx].Scale = 0;
							} else {
								// キー名と値に分解する
								keyName = "";
								keyValue = "";
								// Every key in this branch writes into ParamInfo[paramIdx], the
								// slot opened by the latest "[parameter]" header. Repeating a
								// single-valued key such as Name overwrites the earlier value,
								// while the condition keys below add entries instead.
								if (GlobalModule.GetKeyAndValue(strBuffer, ref keyName, ref keyValue)) {
									keyName = GlobalModule.TrimString(keyName);
									// グループ名
									if (keyName.Equals("GroupName")) {
										INVInfo.ParamInfo[paramIdx].GroupName = GlobalModule.TrimString(keyValue);
									}
									// 識別子
									else if (keyName.Equals("Identifier")) {
										INVInfo.ParamInfo[paramIdx].Identifier = GlobalModule.TrimString(keyValue);
									}
									// 名称
									else if (keyName.Equals("Name")) {
										INVInfo.ParamInfo[paramIdx].Name = GlobalModule.TrimString(keyValue);
									}
									// 説明
									else if (keyName.Equals("Description")) {
										INVInfo.ParamInfo[paramIdx].Description = GlobalModule.TrimString(keyValue);
									}
									// アドレス
									else if (keyName.Equals("Address")) {
										// The value is trimmed before the "$" test, so spaces
										// around it are allowed in both notations.
										keyValue = GlobalModule.TrimString(keyValue);
										// 16進数表記がついていない場合は10進数表記
										if (keyValue.StartsWith("$")) {
											hexValue = checked((int)INVInfo.ParamInfo[paramIdx].Address);
											parsed = GlobalModule.StrHexToInt(Strings.Mid(keyValue, 2), ref hexValue);
											INVInfo.ParamInfo[paramIdx].Address = checked((uint)hexValue);
											if (! parsed) {
												throw (new System.ApplicationException(keyName));
											}
										} else {
											hexValue = checked((int)INVInfo.ParamInfo[paramIdx].Address);
											parsed = GlobalModule.StrHexToInt(Strings.Mid(keyValue, 1), ref hexValue);
											INVInfo.ParamInfo[paramIdx].Address = checked((uint)hexValue);
											if (! parsed) {
												throw (new System.ApplicationException(keyName));
											}
										}
									}
									// レジスタ番号
									else if (keyName.Equals("RegisterNo")) {
										keyValue = GlobalModule.TrimString(keyValue);
										// 16進数表記がついていない場合は10進数表記
										if (keyValue.StartsWith("$")) {
											hexValue = checked((int)INVInfo.ParamInfo[paramIdx].RegisterNo);
											parsed = GlobalModule.StrHexToInt(Strings.Mid(keyValue, 2), ref hexValue);
											INVInfo.ParamInfo[paramIdx].RegisterNo = checked((uint)hexValue);
											if (! parsed) {
												// RegisterNoSpecification records whether a
												// RegisterNo line for this slot was parsed. It is
												// set to false just before the throw and to true on
												// success, and it is not touched when the block has
												// no RegisterNo line.
												INVInfo.ParamInfo[paramIdx].RegisterNoSpecification = false;
												throw (new System.ApplicationException(keyName));
											} else {
												INVInfo.ParamInfo[paramIdx].RegisterNoSpecification = true;
											}
										} else {
											hexValue = checked((int)INVInfo.ParamInfo[paramIdx].RegisterNo);
											parsed = GlobalModule.StrHexToInt(Strings.Mid(keyValue, 1), ref hexValue);
											INVInfo.ParamInfo[paramIdx].RegisterNo = checked((uint)hexValue);
											if (! parsed) {
												INVInfo.ParamInfo[paramIdx].RegisterNoSpecification = false;
												throw (new System.ApplicationException(keyName));
											} else {
												INVInfo.ParamInfo[paramIdx].RegisterNoSpecification = true;
											}
										}
									}
									// コイル番号
									else if (keyName.Equals("CoilNo")) {
										keyValue = GlobalModule.TrimString(keyValue);
										// 16進数表記がついていない場合は10進数表記
										if (keyValue.StartsWith("$")) {
											hexValue = checked((int)INVInfo.ParamInfo[paramIdx].CoilNo);
											parsed = GlobalModule.StrHexToInt(Strings.Mid(keyValue, 2), ref hexValue);
											INVInfo.ParamInfo[paramIdx].CoilNo = checked((uint)hexValue);
											if (! parsed) {
												// CoilNoSpecification follows the same rule for
												// CoilNo: false just before a failed parse throws,
												// and true after a parse that works.
												INVInfo.ParamInfo[paramIdx].CoilNoSpecification = false;
												throw (new System.ApplicationException(keyName));
											} else {
												INVInfo.ParamInfo[paramIdx].CoilNoSpecification = true;
											}
										} else {
											hexValue = checked((int)INVInfo.ParamInfo[paramIdx].CoilNo);
											parsed = GlobalModule.StrHexToInt(Strings.Mid(keyValue, 1), ref hexValue);
											INVInfo.ParamInfo[paramIdx].CoilNo = checked((uint)hexValue);
											if (! parsed) {
												INVInfo.ParamInfo[paramIdx].CoilNoSpecification = false;
												throw (new System.ApplicationException(keyName));
											} else {
												INVInfo.ParamInfo[paramIdx].CoilNoSpecification = true;
											}
										}
									}
									// トリップポイントとアドレス対応表
									else if (keyName.Equals("TripPointToAddress")) {
										items = keyValue.Split(new char[]{','});
										if (! Information.IsNothing(items)) {
											// The array is sized to the item count.
											// Slot idx holds the address for item idx, so
											// "$10,$20" gives two entries.
											INVInfo.ParamInfo[paramIdx].TripPointToAddress = new uint[items.Length];
											lastIdx = items.Length - 1;
											idx = 0;
											while (idx <= lastIdx) {
												items[idx] = GlobalModule.TrimString(items[idx]);
												// 16進数表記がついていない場合は10進数表記
												if (items[idx].StartsWith("$")) {
													// The new array's elements start at 0, so the seed
													// passed to StrHexToInt is 0. A failing item throws,
													// and the items after it are not parsed.
													hexValue = checked((int)INVInfo.ParamInfo[paramIdx].TripPointToAddress[idx]);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[idx], 2), ref hexValue);
													INVInfo.ParamInfo[paramIdx].TripPointToAddress[idx] = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												} else {
													hexValue = checked((int)INVInfo.ParamInfo[paramIdx].TripPointToAddress[idx]);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[idx], 1), ref hexValue);
													INVInfo.ParamInfo[paramIdx].TripPointToAddress[idx] = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												}
												idx += 1;
											}
										}
									}
									// トリップポイントとレジスタ番号対応表
									else if (keyName.Equals("TripPointToRegisterNo")) {
										items = keyValue.Split(new char[]{','});
										if (! Information.IsNothing(items)) {
											// This uses the same per-item parsing as
											// TripPointToAddress and produces one register number
											// for each item index.
											INVInfo.ParamInfo[paramIdx].TripPointToRegisterNo = new uint[items.Length];
											lastIdx = items.Length - 1;
											idx = 0;
											while (idx <= lastIdx) {
												items[idx] = GlobalModule.TrimString(items[idx]);
												// 16進数表記がついていない場合は10進数表記
												if (items[idx].StartsWith("$")) {
													hexValue = checked((int)INVInfo.ParamInfo[paramIdx].TripPointToRegisterNo[idx]);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[idx], 2), ref hexValue);
													INVInfo.ParamInfo[paramIdx].TripPointToRegisterNo[idx] = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												} else {
													hexValue = checked((int)INVInfo.ParamInfo[paramIdx].TripPointToRegisterNo[idx]);
													parsed = GlobalModule.StrHexToInt(Strings.Mid(items[idx], 1), ref hexValue);
													INVInfo.ParamInfo[paramIdx].TripPointToRegisterNo[idx] = checked((uint)hexValue);
													if (! parsed) {
														throw (new System.ApplicationException(keyName));
													}
												}
												idx += 1;
											}
										}
									}
									// サイズ
									else if (keyName.Equals("Size")) {
										// StrToInt gets the raw, untrimmed value here.
										if (! (GlobalModule.StrToInt(keyValue, ref INVInfo.ParamInfo[paramIdx].Size))) {
											throw (new System.ApplicationException(keyName));
										}
									}
									// 小数点以下桁数
									else if (keyName.Equals("DecimalPlaces")) {
										// 最初の文字列
										if (decimalPlacesCnt == 0) {
											// The first DecimalPlaces line of a block allocates
											// new one-element arrays, so nothing carries over from
											// an earlier block. Each further line grows both
											// arrays by one with Utils.CopyArray and keeps the
											// earlier entries. Three lines give arrays of length 3
											// with entries at indices 0, 1 and 2, and each
											// condition text and its parsed parts share an index.
											INVInfo.ParamInfo[paramIdx].DecimalPlacesCondition = new string[decimalPlacesCnt+1];
											INVInfo.ParamInfo[paramIdx].DecimalPlacesConditionPart = new INVInfoClass.ConditionPartsTbl[decimalPlacesCnt+1];
										} else {
											INVInfo.ParamInfo[paramIdx].DecimalPlacesCondition = (string[])Utils.CopyArray(INVInfo.ParamInfo[paramIdx].DecimalPlacesCondition, new string[decimalPlacesCnt+1]);
											INVInfo.ParamInfo[paramIdx].DecimalPlacesConditionPart = (INVInfoClass.ConditionPartsTbl[])Utils.CopyArray(INVInfo.ParamInfo[paramIdx].DecimalPlacesConditionPart, new INVInfoClass.ConditionPartsTbl[decimalPlacesCnt+1]);
										}
										// 立ち上がり・立下りを記憶する(記号と値フラグのみとする)
										// 値の保存
										INVInfo.ParamInfo[paramIdx].DecimalPlacesCondition[decimalPlacesCnt] = GlobalModule.TrimString(keyValue);
										// The stored condition text is trimmed, but GetValueToList
										// gets the untrimmed value.
										GlobalModule.GetValueToList(keyValue, ref INVInfo.ParamInfo[paramIdx].DecimalPlacesConditionPart[decimalPlacesCnt].parts);
										decimalPlacesCnt += 1;
									}
									// 表示用小数点以下桁数
									else if (keyName.Equals("DisplayDecimalPlaces")) {
										// 最初の文字列
										if (dispDecimalPlacesCnt == 0) {
											// This uses the same grow-by-one pattern as
											// DecimalPlaces, driven by dispDecimalPlacesCnt.
											INVInfo.ParamInfo[paramIdx].DisplayDecimalPlacesCondition = new string[dispDecimalPlacesCnt+1];
											INVInfo.ParamInfo[paramIdx].DisplayDecimalPlacesConditionPart = new INVInfoClass.ConditionPartsTbl[dispDecimalPlacesCnt+1];
										} else {
											INVInfo.ParamInfo[paramIdx].DisplayDecimalPlacesCondition = (string[])Utils.CopyArray(INVInfo.ParamInfo[paramIdx].DisplayDecimalPlacesCondition, new string[dispDecimalPlacesCnt+1]);
											INVInfo.ParamInfo[paramIdx].DisplayDecimalPlacesConditionPart = (INVInfoClass.ConditionPartsTbl[])Utils.CopyArray(INVInfo.ParamInfo[paramIdx].DisplayDecimalPlacesConditionPart, new INVInfoClass.ConditionPartsTbl[dispDecimalPlacesCnt+1]);
										}
										// 立ち上がり・立下りを記憶する(記号と値フラグのみとする)
										// 値の保存
										INVInfo.ParamInfo[paramIdx].DisplayDecimalPlacesCondition[dispDecimalPlacesCnt] = GlobalModule.TrimString(keyValue);
										GlobalModule.GetValueToList(keyValue, ref INVInfo.ParamInfo[paramIdx].DisplayDecimalPlacesConditionPart[dispDecimalPlacesCnt].parts);
										dispDecimalPlacesCnt += 1;
									}
									// スケール値
									else if (keyName.Equals("Scale")) {
										// double.Parse with the invariant culture accepts
										// surrounding whitespace, so the untrimmed value is read
										// correctly. Text that is not a number throws and ends the
										// read.
										INVInfo.ParamInfo[paramIdx].Scale = double.Parse(keyValue, System.Globalization.CultureInfo.InvariantCulture);
									}
									// 変更点数値(0か1でよい）225追加対応07/10/10
									else if (keyName.Equals("ChangePointValue")) {
										INVInfo.ParamInfo[paramIdx].ChangePointValue = Conversions.ToLong(GlobalModule.TrimString(keyValue));
									}
									// インバータで表示されるのと同様の表示種類の識別子
									else if (keyName.Equals("DisplayKind")) {
										INVInfo.ParamInfo[paramIdx].DisplayKind = GlobalModule.TrimString(keyValue);
									}
									// 値＋文字列
									else if (keyName.Equals("ValueStrings")) {
										// もし値がない場合は、上位項目として判断して無視する
										GlobalModule.GetValueToList(keyValue, ref INVInfo.ParamInfo[paramIdx].ValueStrings);
										// 単に「値＋文字列」形式の配列を「値」、「文字列」の2つの配列に変換する
										this.GetCombinationList(INVInfo.ParamInfo[paramIdx].ValueStrings, ref INVInfo.ParamInfo[paramIdx].Values, ref INVInfo.ParamInfo[paramIdx].Strings);
									}
									// 値＋ヘルプ文
									else if (keyName.Equals("ValueHelp")) {
										// The key half of each pair goes into a local array that
										// is dropped afterwards. Only the help texts are kept in
										// ValueHelp, in the order the pairs appear on the line.
										string[] tmpValueStrings = new string[0];
										int[] tmpValueKeyList = new int[0];
										// もし値がない場合は、上位項目として判断して無視する
										GlobalModule.GetValueToList(keyValue, ref tmpValueStrings);
										// 単に「値＋文字列」形式の配列を「値＋ヘルプ文」の2つの配列に変換する
										this.GetCombinationList(tmpValueStrings, ref tmpValueKeyList, ref INVInfo.ParamInfo[paramIdx].ValueHelp);
									}
									// ValueStringが存在しないときに使用する。選択毎にListRelationIDの下に定義してある各パラメータの表示非表示を行う。
									else if (keyName.Equals("ListRelationID")) {
										// もし値がない場合は、上位項目として判断して無視する
										GlobalModule.GetValueToList(keyValue, ref INVInfo.ParamInfo[paramIdx].ListRelationID);
									}
									// 画面表示対象フラグ
									else if (keyName.Equals("Visible")) {
										if (! (GlobalModule.StrToBool(keyValue, ref INVInfo.ParamInfo[paramIdx].Visible))) {
											throw (new System.ApplicationException(keyName));
										}
									}
									// アクセスフラグ
									else if (keyName.Equals("AccessType")) {
										INVInfo.ParamInfo[paramIdx].AccessType = GlobalModule.TrimString(keyValue);
										// Both sides are upper-cased with the invariant culture
										// before comparing, so "readwrite" or "READONLY" also
										// match. Any other text throws, but AccessType has already
										// been stored by then.
										if (Operators.CompareString(INVInfo.ParamInfo[paramIdx].AccessType.ToUpperInvariant(), "ReadWrite".ToUpperInvariant(), false) == 0) {
											// 書込み可能
											INVInfo.ParamInfo[paramIdx].Write = true;
										} else if (Operators.CompareString(INVInfo.ParamInfo[paramIdx].AccessType.ToUpperInvariant(), "ReadOnly".ToUpperInvariant(), false) == 0) {
											// 書込み禁止
											INVInfo.ParamInfo[paramIdx].Write = false;
										} else {
											throw (new System.ApplicationException(keyName));
										}
									}
									// RTEフラグ
									else if (keyName.Equals("RTE")) {
										if (! (GlobalModule.StrToBool(keyValue, ref INVInfo.ParamInfo[paramIdx].RTE))) {
											throw (new System.ApplicationException(keyName));
										}
									}
									// インバータ特性フラグ
									else if (keyName.Equals("InverterProperty")) {
										if (! (GlobalModule.StrToBool(keyValue, ref INVInfo.ParamInfo[paramIdx].InverterProperty))) {
											throw (new System.ApplicationException(keyName));
										}
									}
									// デフォルト値
									else if (keyName.Equals("DefaultValue")) {
										// When UserDisp is still null, the default also becomes
										// UserValue and UserDisp; for example "50.5" gives
										// UserValue 50.5 and UserDisp "50.5". Once UserDisp is
										// set, a later DefaultValue line changes only
										// DefaultValue.
										INVInfo.ParamInfo[paramIdx].DefaultValue = double.Parse(keyValue, System.Globalization.CultureInfo.InvariantCulture);
										// ファイルからの取得の場合、表示文字列には数値上のデフォルト値を初期値として表示して取得する
										if (Information.IsNothing(INVInfo.ParamInfo[paramIdx].UserDisp)) {
											INVInfo.ParamInfo[paramIdx].UserValue = INVInfo.ParamInfo[paramIdx].DefaultValue;
											INVInfo.ParamInfo[paramIdx].UserDisp = INVInfo.ParamInfo[paramIdx].DefaultValue.ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
										}
									}
									// デフォルト値の条件以下
									else if (keyName.Equals("DefCondition")) {
										// 最初の文字列
										if (defConditionCnt == 0) {
											INVInfo.ParamInfo[paramIdx].DefCondition = new string[defConditionCnt+1];
											INVInfo.ParamInfo[paramIdx].DefConditionPart = new INVInfoClass.ConditionPartsTbl[defConditionCnt+1];
										} else {
											INVInfo.ParamInfo[paramIdx].DefCondition = (string[])Utils.CopyArray(INVInfo.ParamInfo[paramIdx].DefCondition, new string[defConditionCnt+1]);
											INVInfo.ParamInfo[paramIdx].DefConditionPart = (INVInfoClass.ConditionPartsTbl[])Utils.CopyArray(INVInfo.ParamInfo[paramIdx].DefConditionPart, new INVInfoClass.ConditionPartsTbl[defConditionCnt+1]);
										}
										// 値の保存
										INVInfo.ParamInfo[paramIdx].DefCondition[defConditionCnt] = GlobalModule.TrimString(keyValue);
										GlobalModule.GetValueToList(keyValue, ref INVInfo.ParamInfo[paramIdx].DefConditionPart[defConditionCnt].parts);
										defConditionCnt += 1;
									}
									// 単位
									else if (keyName.Equals("Unit")) {
										// 最初の文字列
										if (unitCnt == 0) {
											// Only the first Unit line sets Unit itself. Every
											// Unit line, the first one included, is also added to
											// UnitCondition and UnitConditionPart in the same
											// grow-by-one way as the other condition keys.
											INVInfo.ParamInfo[paramIdx].Unit = GlobalModule.TrimString(keyValue);
											INVInfo.ParamInfo[paramIdx].UnitCondition = new string[unitCnt+1];
											INVInfo.ParamInfo[paramIdx].UnitConditionPart = new INVInfoClass.ConditionPartsTbl[unitCnt+1];
										} else {
											INVInfo.ParamInfo[paramIdx].UnitCondition = (string[])Utils.CopyArray(INVInfo.ParamInfo[paramIdx].UnitCondition, new string[unitCnt+1]);
											INVInfo.ParamInfo[paramIdx].UnitConditionPart = (INVInfoClass.ConditionPartsTbl[])Utils.CopyArray(INVInfo.ParamInfo[paramIdx].UnitConditionPart, new INVInfoClass.ConditionPartsTbl[unitCnt+1]);
										}
										// 立ち上がり・立下りを記憶する(記号と値フラグのみとする)
										// 値の保存
										INVInfo.ParamInfo[paramIdx].UnitCondition[unitCnt] = GlobalModule.TrimString(keyValue);
										GlobalModule.GetValueToList(keyValue, ref INVInfo.ParamInfo[paramIdx].UnitConditionPart[unitCnt].parts);
										unitCnt += 1;
									}
									// RelationID
									else if (keyName.Equals("RelationID")) {
										// もし値がない場合は、上位項目として判断して無視する
										GlobalModule.GetValueToList(keyValue, ref INVInfo.ParamInfo[paramIdx].RelationID);
									}
									// 設定条件
									else if (keyName.Equals("UserCondition")) {
										// 最初の文字列
										if (userConditionCnt == 0) {
											INVInfo.ParamInfo[paramIdx].UserCondition = new string[userConditionCnt+1];
											INVInfo.ParamInfo[paramIdx].UserConditionPart = new INVInfoClass.ConditionPartsTbl[userConditionCnt+1];
										} else {
											INVInfo.ParamInfo[paramIdx].UserCondition = (string[])Utils.CopyArray(INVInfo.ParamInfo[paramIdx].UserCondition, new string[userConditionCnt+1]);
											INVInfo.ParamInfo[paramIdx].UserConditionPart = (INVInfoClass.ConditionPartsTbl[])Utils.CopyArray(INVInfo.ParamInfo[paramIdx].UserConditionPart, new INVInfoClass.ConditionPartsTbl[userConditionCnt+1]);
										}
										// 値の保存
										INVInfo.ParamInfo[paramIdx].UserCondition[userConditionCnt] = GlobalModule.TrimString(keyValue);
										GlobalModule.GetValueToList(keyValue, ref INVInfo.ParamInfo[paramIdx].UserConditionPart[userConditionCnt].parts);
										userConditionCnt += 1;
									}
									// 最小値
									else if (keyName.Equals("MinCondition")) {
										// 最初の文字列
										if (minConditionCnt == 0) {
											// MinCondition and MaxCondition each keep their own
											// counter, so their arrays grow separately. Two
											// MinCondition lines and one MaxCondition line give
											// lengths 2 and 1. DefCondition, UserCondition and
											// VisibleCondition work the same way.
											INVInfo.ParamInfo[paramIdx].MinCondition = new string[minConditionCnt+1];
											INVInfo.ParamInfo[paramIdx].MinConditionPart = new INVInfoClass.ConditionPartsTbl[minConditionCnt+1];
										} else {
											INVInfo.ParamInfo[paramIdx].MinCondition = (string[])Utils.CopyArray(INVInfo.ParamInfo[paramIdx].MinCondition, new string[minConditionCnt+1]);
											INVInfo.ParamInfo[paramIdx].MinConditionPart = (INVInfoClass.ConditionPartsTbl[])Utils.CopyArray(INVInfo.ParamInfo[paramIdx].MinConditionPart, new INVInfoClass.ConditionPartsTbl[minConditionCnt+1]);
										}
										// 値の保存
										INVInfo.ParamInfo[paramIdx].MinCondition[minConditionCnt] = GlobalModule.TrimString(keyValue);
										GlobalModule.GetValueToList(keyValue, ref INVInfo.ParamInfo[paramIdx].MinConditionPart[minConditionCnt].parts);
										minConditionCnt += 1;
									}
									// 最大値
									else if (keyName.Equals("MaxCondition")) {
										// 最初の文字列
										if (maxConditionCnt == 0) {
											INVInfo.ParamInfo[paramIdx].MaxCondition = new string[maxConditionCnt+1];
											INVInfo.ParamInfo[paramIdx].MaxConditionPart = new INVInfoClass.ConditionPartsTbl[maxConditionCnt+1];
										} else {
											INVInfo.ParamInfo[paramIdx].MaxCondition = (string[])Utils.CopyArray(INVInfo.ParamInfo[paramIdx].MaxCondition, new string[maxConditionCnt+1]);
											INVInfo.ParamInfo[paramIdx].MaxConditionPart = (INVInfoClass.ConditionPartsTbl[])Utils.CopyArray(INVInfo.ParamInfo[paramIdx].MaxConditionPart, new INVInfoClass.ConditionPartsTbl[maxConditionCnt+1]);
										}
										// 値の保存
										INVInfo.ParamInfo[paramIdx].MaxCondition[maxConditionCnt] = GlobalModule.TrimString(keyValue);
										GlobalModule.GetValueToList(keyValue, ref INVInfo.ParamInfo[paramIdx].MaxConditionPart[maxConditionCnt].parts);
										maxConditionCnt += 1;
									}
									// 表示条件
									else if (keyName.Equals("VisibleCondition")) {
										// 最初の文字列
										if (visibleConditionCnt == 0) {
											INVInfo.ParamInfo[paramIdx].VisibleCondition = new string[visibleConditionCnt+1];
											INVInfo.ParamInfo[paramIdx].VisibleConditionPart = new INVInfoClass.ConditionPartsTbl[visibleConditionCnt+1];
										} else {
											INVInfo.ParamInfo[paramIdx].VisibleCondition = (string[])Utils.CopyArray(INVInfo.ParamInfo[paramIdx].VisibleCondition, new string[visibleConditionCnt+1]);
											INVInfo.ParamInfo[paramIdx].VisibleConditionPart = (INVInfoClass.ConditionPartsTbl[])Utils.CopyArray(INVInfo.ParamInfo[paramIdx].VisibleConditionPart, new INVInfoClass.ConditionPartsTbl[visibleConditionCnt+1]);
										}
										// 値の保存
										INVInfo.ParamInfo[paramIdx].VisibleCondition[visibleConditionCnt] = GlobalModule.TrimString(keyValue);
										GlobalModule.GetValueToList(keyValue, ref INVInfo.ParamInfo[paramIdx].VisibleConditionPart[visibleConditionCnt].parts);
										visibleConditionCnt += 1;
									}
									// 編集許可値
									else if (keyName.Equals("PermissionValue")) {
										// An empty value leaves PermissionValue as it was.
										// Otherwise every comma-separated item must parse as a
										// number: "0,1,2" gives {0, 1, 2}, while "1,,2" throws on
										// the empty item and ends the read.
										if (! string.IsNullOrEmpty(keyValue)) {
											// ,で要素間を区切る
											values = keyValue.Split(new char[]{','});
											// 空の配列を取得
											INVInfo.ParamInfo[paramIdx].PermissionValue = new double[values.Length];
											// 配列に値を登録していく
											for (idx = 0; idx < values.Length; idx++) {
												INVInfo.ParamInfo[paramIdx].PermissionValue[idx] = double.Parse(values[idx], System.Globalization.CultureInfo.InvariantCulture);
											}
										}
									}
									// ロック対象
									else if (keyName.Equals("LockTarget")) {
										GlobalModule.GetValueToList(keyValue, ref INVInfo.ParamInfo[paramIdx].LockTarget);
									}
									// 複数ロック対象
									else if (keyName.Equals("LockTargetMulti")) {
										GlobalModule.GetValueToList(keyValue, ref INVInfo.ParamInfo[paramIdx].LockTargetMulti);
									}
									// SFT対象
									else if (keyName.Equals("SFTFlag")) {
										GlobalModule.GetValueToList(keyValue, ref INVInfo.ParamInfo[paramIdx].SFTFlag);
									}
									// モニタ対象
									else if (keyName.Equals("MonitorFlag")) {
										if (! (GlobalModule.StrToBool(keyValue, ref INVInfo.ParamInfo[paramIdx].MonitorFlag))) {
											throw (new System.ApplicationException(keyName));
										}
									}
									// 編集値変換タイプ
									else if (keyName.Equals("EditValueConvertion")) {
										INVInfo.ParamInfo[paramIdx].EditValueConvertion = GlobalModule.TrimString(keyValue);
									}
									// インバータ値変換タイプ
									else if (keyName.Equals("InvValueConvertion")) {
										INVInfo.ParamInfo[paramIdx].InvValueConvertion = GlobalModule.TrimString(keyValue);
									}
								}
							}
						}
					}
				}
				//**************************************************************************
				// INV情報ファイル後の処理
				//**************************************************************************
				// 辞書の作成
				this.MakeDictionary();
				// MakeDictionary runs only after the whole file has been read without error. It is
				// inside the try, so a failure there also returns false.
				return true;
			}
			// エラー時の処理
			catch (Exception ex) {
				// SetProjectError and ClearProjectError keep the Visual Basic Err state in step
				// around the handled exception. The logged text is the exception message plus the
				// stack trace, and for the ApplicationExceptions thrown above the message is the
				// name of the key that failed.
				ProjectData.SetProjectError(ex);
				SharedResource.trace.TraceEvent(System.Diagnostics.TraceEventType.Information,0,ex.Message+"\r"+ex.StackTrace);
				ProjectData.ClearProjectError();
				// On failure, the fields and ParamInfo slots filled before the failing line stay
				// as they are, because nothing is rolled back.
				return false;
			}
			
			// 後片付け
			finally {
				// The finally block closes the reader on every path out of the try, both the
				// normal return and the exception path.
				if (fileIn != null) {
					// ファイルクローズ
					fileIn.Close();
				}
			}
		}
	}
	#endregion
}
