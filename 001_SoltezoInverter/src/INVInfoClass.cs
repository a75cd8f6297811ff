/*
 * Holds one inverter's definition as a serializable table (INVInfoTbl, whose ParamInfo array holds
 * one ParamInfoTbl per parameter) plus lookup dictionaries that are not serialized and are built
 * from that table by MakeDictionary. The constructor fixes size limits and leaves both parameter
 * address ranges empty. MakeDictionary turns the "code:name" power list, the type name map, the
 * type list crossed with the power and voltage codes, and the parameter identifiers into keyed
 * tables. It must run after the table is filled, and again after deserialization, because until
 * then the dictionaries, and so Parameters, are null.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Draviria.MotorProgrammingInfo;

namespace Soltezo.Inverter
{
    [Serializable, ComVisible(false)]
    public partial class INVInfoClass
    {
        private const char IsfDelimiter = ',';

        /// <summary>
        /// A struct field, so the constructor and other code write its members in place on this
        /// object; it is serialized with the object.
        /// </summary>
        public INVInfoClass.INVInfoTbl INVInfo;

        /// <summary>
        /// Not serialized, so null after deserialization until MakeDictionary rebuilds it. Keys are
        /// power * 0x100 + voltage, e.g. power 7 and voltage 2 give 0x702 = 1794.
        /// </summary>
        [System.NonSerialized] private IDictionary<int, string> mInvTypeNameOnPxV;
        [System.NonSerialized] private IDictionary<int, string> mPowerNameOnValue;
        [System.NonSerialized] private IDictionary<int, string> mInvTypeNameOnConv;
        /// <summary>
        /// Maps a parameter Identifier to its slot in INVInfo.ParamInfo; exposed as Parameters.
        /// </summary>
        [System.NonSerialized] private IDictionary<string, int> mParameterIndex;

        /// <summary>
        /// The empty-string start comes only from this initializer, so a copy restored without
        /// running it holds null.
        /// </summary>
        [NonSerialized]
        private string mDeviceName = string.Empty;

        /// <summary>
        /// Capacities set by the constructor: 0x80 = 128 type entries, 0x400 = 1024 parameters,
        /// 0x20 = 32 value strings and relations, 0x10 = 16 conditions, 4 permission values, 10
        /// locks.
        /// </summary>
        private int D_InvTypeListSize;
        private int D_PrmInfoSize;
        private int D_ValueStringSize;
        private int D_RelationSize;
        private int D_ConditionSize;
        private int D_PermissionValueSize;
        private int D_LockSize;

        /// <summary>
        /// Stored only through SetPath and SetUpPath.
        /// </summary>
        private string fpath;
        private string upfpath;

        private IDictionary<string, RelationalProperty> relations;
        private Stack<RelationalProperty> tracePath;
        private int topPriorityLevel;
        /// <summary>
        /// Set by the constructor and replaceable through the write-only FdtInterface property.
        /// </summary>
        private FdtInterfaceImpl mFdtInterfaceImpl;

        /// <summary>
        /// Static and not readonly, so one assignment changes the value for every instance.
        /// </summary>
        public static string INV_DEBUG_PARAMETER = "C091";
        public static string INV_DEBUG_PARAMETER_SJP1 = "UC-01";

        internal string DeviceName
        {
            get { return mDeviceName; }
            set { mDeviceName = value; }
        }

        public INVInfoClass(FdtInterfaceImpl parent)
        {
            this.D_InvTypeListSize = 0x80;
            this.D_PrmInfoSize = 0x400;
            this.D_ValueStringSize = 0x20;
            this.D_RelationSize = 0x20;
            this.D_ConditionSize = 0x10;
            this.D_PermissionValueSize = 4;
            this.D_LockSize = 10;
            // Each Min of 1 lies above its Max of 0, so no address falls between them until other
            // bounds are stored.
            this.INVInfo.ParamAddrMin1 = 1;
            this.INVInfo.ParamAddrMax1 = 0;
            this.INVInfo.ParamAddrMin2 = 1;
            this.INVInfo.ParamAddrMax2 = 0;
            this.INVInfo.ResetAddress = 0;
            this.mFdtInterfaceImpl = parent;
        }

        public FdtInterfaceImpl FdtInterface
        {
            // Replaces the parent given to the constructor; there is no getter.
            set { mFdtInterfaceImpl = value; }
        }

        internal IDictionary<string, int> Parameters {
            get {
                // Returns the live dictionary, so changes through it alter this object's index;
                // null before MakeDictionary has run.
                return mParameterIndex;
            }
        }

        public void SetPath(string path)
        {
            fpath = path;
        }

        public void SetUpPath(string path)
        {
            upfpath = path;
        }

        /// <summary>
        /// Splits "value:text" items into a value array and a text array of the same length. An
        /// item that is not such a pair throws, and the read that called this ends with false.
        /// </summary>
        private void GetCombinationList(string[] list, ref int[] values, ref string[] strings)
        {
            if (list == null) {
                // A null list leaves values and strings exactly as the caller passed them, e.g.
                // the empty arrays MakeDictionary starts with.
                return;
            }
            values = new int[list.Length];
            strings = new string[list.Length];
            for (int idx = 0; idx < list.Length; idx++) {
                // A count of 2 keeps later colons in the text: "3:A:B" gives 3 and "A:B". An item
                // with no colon has no pair[1] and throws.
                string[] pair = list[idx].Split(new char[]{':'}, 2);
                // Invariant culture keeps parsing the same on any system locale; "15" parses,
                // "0x0F" throws.
                values[idx] = int.Parse(pair[0], System.Globalization.CultureInfo.InvariantCulture);
                strings[idx] = pair[1];
            }
        }

        /// <summary>
        /// Keeps the codes of the power list's "code:name" items.
        /// </summary>
        private void GetCombinationList(string[] list, ref int[] cmb)
        {
            // The names are parsed but discarded; only the codes reach cmb.
            string[] names = null;
            GetCombinationList(list, ref cmb, ref names);
        }

        /// <summary>
        /// Keeps the codes of the voltage list's "code:name" items.
        /// </summary>
        private void GetVoltageCombinationList(string[] list, ref int[] cmb)
        {
            string[] names = null;
            GetCombinationList(list, ref cmb, ref names);
        }

        /// <summary>
        /// Builds the lookup tables that are not serialized: power names by power code, type
        /// names by conversion code (InvTypeListName), type names by power and voltage code
        /// (InvTypeList gives one name for each pair, powers outer, key power * 0x100 + voltage),
        /// and the slot of each parameter by its Identifier.
        /// </summary>
        private void MakeDictionary()
        {
            // Each call starts from new dictionaries, dropping anything built earlier.
            mPowerNameOnValue = new Dictionary<int, string>();
            mInvTypeNameOnConv = new Dictionary<int, string>();
            mInvTypeNameOnPxV = new Dictionary<int, string>();
            mParameterIndex = new Dictionary<string, int>();
            // Empty starting arrays make the loop run zero times when PowerList is null.
            int[] powerCodes = new int[0];
            string[] powerNames = new string[0];
            GetCombinationList(INVInfo.PowerList, ref powerCodes, ref powerNames);
            for (int idx = 0; idx < powerCodes.Length; idx++) {
                // Indexer assignment means a repeated power code keeps its last name instead of
                // throwing.
                mPowerNameOnValue[powerCodes[idx]] = powerNames[idx];
            }
            if (INVInfo.InvTypeListName != null) {
                // Entries are copied, so later changes to InvTypeListName are not seen here.
                foreach (KeyValuePair<int, string> entry in INVInfo.InvTypeListName) {
                    mInvTypeNameOnConv[entry.Key] = entry.Value;
                }
            }
            // All three arrays are needed; if any is null no type names by power and voltage are
            // built.
            if (INVInfo.InvTypeList != null && INVInfo.PowerListCmb != null && INVInfo.VoltageListCmb != null) {
                int typeIdx = 0;
                foreach (int power in INVInfo.PowerListCmb) {
                    foreach (int voltage in INVInfo.VoltageListCmb) {
                        // The guard stops at the end of InvTypeList: missing names leave later
                        // pairs out, extra names are ignored. With powers (1,2) and voltages
                        // (4,5,6), power 2 and voltage 5 is the fifth pair, takes InvTypeList[4],
                        // key 0x205 = 517.
                        if (typeIdx < INVInfo.InvTypeList.Length) {
                            // A voltage code of 0x100 or more overlaps the next power's keys, and
                            // the later pair overwrites.
                            mInvTypeNameOnPxV[power * 0x100 + voltage] = INVInfo.InvTypeList[typeIdx++];
                        }
                    }
                }
            }
            if (INVInfo.ParamInfo != null) {
                for (int idx = 0; idx < INVInfo.ParamInfo.Length; idx++) {
                    // Parameters with a null Identifier get no entry; a repeated Identifier maps
                    // to its last slot.
                    if (INVInfo.ParamInfo[idx].Identifier != null) {
                        mParameterIndex[INVInfo.ParamInfo[idx].Identifier] = idx;
                    }
                }
            }
        }

        /// <summary>
        /// The parts of one condition line, split at its commas.
        /// </summary>
        [Serializable]
        public struct ConditionPartsTbl
        {
            /// <summary>
            /// Each element is one comma-separated piece of a condition line.
            /// </summary>
            public string[] parts;
        }

        /// <summary>
        /// One [parameter] section of the definition file.
        /// </summary>
        [Serializable]
        public struct ParamInfoTbl
        {
            public string GroupName;
            /// <summary>
            /// The key MakeDictionary uses for this parameter in Parameters.
            /// </summary>
            public string Identifier;
            public string Name;
            public string Description;
            public uint Address;
            public uint RegisterNo;
            public bool RegisterNoSpecification;
            public uint CoilNo;
            public bool CoilNoSpecification;
            public uint[] TripPointToAddress;
            public uint[] TripPointToRegisterNo;
            public int Size;
            public string[] DecimalPlacesCondition;
            public ConditionPartsTbl[] DecimalPlacesConditionPart;
            public string[] DisplayDecimalPlacesCondition;
            public ConditionPartsTbl[] DisplayDecimalPlacesConditionPart;
            public double Scale;
            public long ChangePointValue;
            public string DisplayKind;
            public string[] ValueStrings;
            public int[] Values;
            public string[] Strings;
            public string[] ValueHelp;
            public string[] ListRelationID;
            public bool Visible;
            public string AccessType;
            public bool Write;
            public bool RTE;
            public bool InverterProperty;
            public double DefaultValue;
            public string UserDisp;
            public double UserValue;
            public string[] DefCondition;
            public ConditionPartsTbl[] DefConditionPart;
            public string Unit;
            public string[] UnitCondition;
            public ConditionPartsTbl[] UnitConditionPart;
            public string[] RelationID;
            public string[] UserCondition;
            public ConditionPartsTbl[] UserConditionPart;
            public string[] MinCondition;
            public ConditionPartsTbl[] MinConditionPart;
            public string[] MaxCondition;
            public ConditionPartsTbl[] MaxConditionPart;
            public string[] VisibleCondition;
            public ConditionPartsTbl[] VisibleConditionPart;
            public double[] PermissionValue;
            public string[] LockTarget;
            public string[] LockTargetMulti;
            public string[] SFTFlag;
            public bool MonitorFlag;
            public string EditValueConvertion;
            public string InvValueConvertion;
        }

        /// <summary>
        /// The [Inverter] section of the definition file and its parameters.
        /// </summary>
        [Serializable]
        public struct INVInfoTbl
        {
            public string InvClass;
            public string InvClassSub;
            public byte InvClassCode;
            public string InvClassID;
            public string RegionID;
            public string[] ModeSelect;
            public bool SpecialFlag;
            /// <summary>
            /// Read in order with powers outer and voltages inner, one name per pair of
            /// PowerListCmb and VoltageListCmb codes.
            /// </summary>
            public string[] InvTypeList;
            public IDictionary<int, string> InvTypeListName;
            /// <summary>
            /// "code:name" items, split by MakeDictionary into the power name table.
            /// </summary>
            public string[] PowerList;
            /// <summary>
            /// Power codes, combined with VoltageListCmb to key the type names.
            /// </summary>
            public int[] PowerListCmb;
            public string[] VoltageList;
            public int[] VoltageListCmb;
            public int TraceCycle;
            public int DisplayArea;
            public double TraceMax;
            public double TraceMin;
            public string[] SortCodeList;
            public int InputCount;
            public int OutputCount;
            public uint SFTAddress;
            public byte SFTSize;
            public string[] SFTTargetID;
            public double SFTTargetCode;
            public string[] SoftLockParams;
            public uint InputAddress;
            public byte InputDataSize;
            public uint InputRegisterNo;
            public uint InputCoilNo;
            public uint OutputAddress;
            public byte OutputDataSize;
            public uint OutputRegisterNo;
            public uint OutputCoilNo;
            public string[] InputTerminalItems;
            public string[] InputTerminals;
            public string[] InputStrings;
            public int[] IValues;
            public string[] IStrings;
            public string[] OutputTerminalItems;
            public string[] OutputTerminals;
            public string[] OutputStrings;
            public int[] OValues;
            public string[] OStrings;
            public uint RunAddress;
            public byte RunDataSize;
            public byte StopCode;
            public byte RunFWCode;
            public byte RunRVCode;
            public uint RunRegisterNo;
            public uint RunCoilNo;
            public byte RunZeroSpeed;
            public uint AlarmAddress;
            public byte AlarmDataSize;
            public byte AlarmCode;
            public uint AlarmRegisterNo;
            public uint AlarmCoilNo;
            public uint ResetAddress;
            public int ResetSize;
            public long ResetData;
            public uint ResetRegisterNo;
            public uint ResetCoilNo;
            public bool EndianFlag;
            public uint TripPointAddress;
            public byte TripPointSize;
            public string TripPointID;
            public string[] TripID;
            public uint AddressPartition;
            public string SetFrequencyName;
            public uint SetFrequencyRegisterNo;
            public int SetFrequencySize;
            public int SetFrequencyDecimalPlaces;
            public double SetFrequencyMinValue;
            public double SetFrequencyMaxValue;
            public string[] AdditionalConnectingCondition;
            public string[] ConnectingInhibitMessage;
            public string HelpForUse;
            /// <summary>
            /// The constructor sets each Min to 1 and each Max to 0.
            /// </summary>
            public uint ParamAddrMin1;
            public uint ParamAddrMax1;
            public uint ParamAddrMin2;
            public uint ParamAddrMax2;
            /// <summary>
            /// Slots whose indexes Parameters stores; reordering this array invalidates a built
            /// index until MakeDictionary runs again.
            /// </summary>
            public ParamInfoTbl[] ParamInfo;
        }
    }
}
