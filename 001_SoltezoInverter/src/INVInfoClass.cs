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
        /// <summary>
        /// This comma separates the fields in the definition-file lines.
        /// </summary>
        private const char IsfDelimiter = ',';

        public INVInfoClass.INVInfoTbl INVInfo;

        /// <summary>
        /// These lookup tables are not serialized, so after deserialization they are null until
        /// they are rebuilt.
        /// </summary>
        [System.NonSerialized] private IDictionary<int, string> mInvTypeNameOnPxV;
        [System.NonSerialized] private IDictionary<int, string> mPowerNameOnValue;
        [System.NonSerialized] private IDictionary<int, string> mInvTypeNameOnConv;
        [System.NonSerialized] private IDictionary<string, int> mParameterIndex;

        /// <summary>
        /// The device name is not serialized either, so a deserialized instance reads it back as
        /// null, not empty.
        /// </summary>
        [NonSerialized]
        private string mDeviceName = string.Empty;

        private int D_InvTypeListSize;
        private int D_PrmInfoSize;
        private int D_ValueStringSize;
        private int D_RelationSize;
        private int D_ConditionSize;
        private int D_PermissionValueSize;
        private int D_LockSize;

        private string fpath;
        private string upfpath;

        private IDictionary<string, RelationalProperty> relations;
        private Stack<RelationalProperty> tracePath;
        private int topPriorityLevel;

        public static string INV_DEBUG_PARAMETER = "C091";
        public static string INV_DEBUG_PARAMETER_SJP1 = "UC-01";

        internal string DeviceName
        {
            get { return mDeviceName; }
            set { mDeviceName = value; }
        }

        public INVInfoClass(FdtInterfaceImpl parent)
        {
            // The D_ sizes are fixed here in the constructor and are not read back from any device
            // definition.
            this.D_InvTypeListSize = 0x80;
            this.D_PrmInfoSize = 0x400;
            this.D_ValueStringSize = 0x20;
            this.D_RelationSize = 0x20;
            this.D_ConditionSize = 0x10;
            this.D_PermissionValueSize = 4;
            this.D_LockSize = 10;
            // Each address range starts with its minimum above its maximum (1 and 0), so it holds
            // no addresses until real bounds are set.
            this.INVInfo.ParamAddrMin1 = 1;
            this.INVInfo.ParamAddrMax1 = 0;
            this.INVInfo.ParamAddrMin2 = 1;
            this.INVInfo.ParamAddrMax2 = 0;
            this.INVInfo.ResetAddress = 0;
            this.mFdtInterfaceImpl = parent;
        }

        public FdtInterfaceImpl FdtInterface
        {
            set { mFdtInterfaceImpl = value; }
        }

        /// <summary>
        /// This returns the live index, not a copy, and it is null until the index is built.
        /// </summary>
        internal IDictionary<string, int> Parameters {
            get {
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
    }
}
