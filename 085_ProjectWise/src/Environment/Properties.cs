/*
 * Exposes one environment's id, table id, name, description, auto-create flag and attribute number
 * from one of two sources. StaticBuffer copies all six values from the native environment list at
 * a given index once, in its constructor, so later reads return that snapshot. Properties holds
 * either such a snapshot or a live Environment.Buffer with a row index; each getter uses the live
 * buffer when it is set and otherwise falls back to the snapshot.
 */
using System;
using System.Runtime.InteropServices;

namespace ProjectWise.Environment
{
    /// <summary>
    /// Environments.SelectAvailable builds one per index right after the native selection, while
    /// its datasource is still active.
    /// </summary>
    internal class StaticBuffer
    {
        private Int32 m_id;
        private Int32 m_tableId;
        private string m_name;
        private string m_description;
        private Int32 m_flags;
        private Int32 m_attrNr;

        /// <summary>
        /// Each field is read once; strings are copied into managed strings, so the object keeps no
        /// reference to native memory afterward.
        /// </summary>
        public unsafe StaticBuffer(Int32 index)
        {
            m_id = Module1.aaApi_GetEnvNumericProperty(1/*Buffer.Property.Id*/, index);
            m_tableId = Module1.aaApi_GetEnvNumericProperty(2/*Buffer.Property.TableId*/, index);

            m_name = new string(Module1.aaApi_GetEnvStringProperty(5/*Buffer.Property.Name*/, index));

            m_description = new string(Module1.aaApi_GetEnvStringProperty(6/*Buffer.Property.Desc*/, index));

            m_flags = Module1.aaApi_GetEnvNumericProperty(3/*Buffer.Property.Flags*/, index);
            m_attrNr = Module1.aaApi_GetEnvNumericProperty(4/*Buffer.Property.AttributeNumber*/, index);
        }

        public Int32 GetId()
        {
            return m_id;
        }

        public Int32 GetTableId()
        {
            return m_tableId;
        }

        public string GetName()
        {
            return m_name;
        }

        public string GetDescription()
        {
            return m_description;
        }

        public Int32 GetFlags()
        {
            return m_flags;
        }

        public Int32 GetAttributeNumber()
        {
            return m_attrNr;
        }
    }
        
    public class Properties
    {
        // Offers different access to the data depending on contructor used.
        // Actual implementation of accessors dispatches to Buff or StaticBuff.
        private readonly StaticBuffer StaticBuff = null;
        private readonly ProjectWise.Environment.Buffer Buff = null;
        /// <summary>
        /// Row of Buff to read; it stays 0 when only the snapshot is used.
        /// </summary>
        private readonly UInt32 Idx;

        internal Properties(StaticBuffer buffer)
        {
            Buff = null;
            Idx = 0;
            StaticBuff = buffer;
        }

        internal Properties(ProjectWise.Environment.Buffer buffer, UInt32 idx)
        {
            Buff = buffer;
            Idx = idx;
            StaticBuff = null;
        }

        public Int32 Id
        {
            get
            {
                // A non-null Buff means the live constructor was used; every getter below follows
                // this same choice.
                Buffer local = Buff;
                return local != null ? local.GetId(Idx) : StaticBuff.GetId();
            }
        }

        public Int32 TableId
        {
            get
            {
                Buffer local = Buff;
                return local != null ? local.GetTableId(Idx) : StaticBuff.GetTableId();
            }
        }

        public string Name
        {
            get
            {
                Buffer local = Buff;
                return local != null ? local.GetName(Idx) : StaticBuff.GetName();
            }
        }

        public string Description
        {
            get
            {
                Buffer local = Buff;
                return local != null ? local.GetDescription(Idx) : StaticBuff.GetDescription();
            }
        }

        public Boolean AutoCreate
        {
            // The return attribute marshals the bool as a single byte across interop.
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                Buffer local = Buff;
                Int32 flags = local != null ? local.GetFlags(Idx) : StaticBuff.GetFlags();
                // Only the lowest flag bit is tested: flags 3 gives true, flags 2 gives false.
                return (flags & 1 /*DMS_ENV_AUTOCREATE_BIT*/) != 0;
            }
        }

        public Int32 AttributeNumber
        {
            get
            {
                Buffer local = Buff;
                return local != null ? local.GetAttributeNumber(Idx) : StaticBuff.GetAttributeNumber();
            }
        }
    }
} // namespace ProjectWise.Environment;
