/*
 * Owns one native FieldMate DB parser for the lifetime of this wrapper. The constructor allocates
 * and constructs it, the getters read the record's text fields from it through Module1, and
 * GetUnManagedPointer lends it out as an IFMHCSyncDataParser. Dispose destructs and frees it once,
 * and the finalizer calls Dispose as well.
 */
using System;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Welbetor.FM.FMHCSyncToolLib
{
    /// <summary>
    /// The rest of the FieldMate DB parser: its native object, the record's text fields and
    /// disposal.
    /// </summary>
    public unsafe partial class CManagedFMDBDataParser
    {
        public CManagedFMDBDataParser()
        {
            // Raw memory of the native object's size is allocated first and then constructed in
            // place; Dispose undoes these two steps in the reverse order.
            m_dataParser = Module1.ConstructCFMDBDataParser((CFMDBDataParser*)Module1.@new((uint)sizeof(CFMDBDataParser)));
        }

        ~CManagedFMDBDataParser()
        {
            // Runs only when the wrapper was not disposed earlier; the null check in Dispose makes
            // it a no-op otherwise.
            Dispose(false);
        }

        public IFMHCSyncDataParser* GetUnManagedPointer()
        {
            // The pointer stays owned by this wrapper, so a caller must not keep it past disposal.
            return (IFMHCSyncDataParser*)this.m_dataParser;
        }

        public string GetProtocolType()
        {
            return Module1.GetProtocolType(this.m_dataParser);
        }

        public string GetDeviceTag()
        {
            return Module1.GetDeviceTag(this.m_dataParser);
        }

        public string GetDeviceLongTag()
        {
            return Module1.GetDeviceLongTag(this.m_dataParser);
        }

        public string GetDBKey()
        {
            return Module1.GetDBKey(this.m_dataParser);
        }

        public string GetHARTDescriptor()
        {
            return Module1.GetHARTDescriptor(this.m_dataParser);
        }

        public string GetHARTMessage()
        {
            return Module1.GetHARTMessage(this.m_dataParser);
        }

        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool _disposing)
        {
            // A second Dispose, or the finalizer after an explicit Dispose, finds null here and
            // does nothing.
            if (m_dataParser != null)
            {
                Module1.DestructCFMDBDataParser(m_dataParser);
                Module1.delete(m_dataParser);
                // Without this reset, a later Dispose would destruct and free the same memory
                // twice.
                m_dataParser = null;
            }
        }
    }
}
