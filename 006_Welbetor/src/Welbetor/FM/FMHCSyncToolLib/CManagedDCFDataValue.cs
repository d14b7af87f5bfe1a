using System;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Welbetor.FM.FMHCSyncToolLib
{
    /// <summary>
    /// Wraps a native DCF value pointer without owning it; disposing never frees the pointed-to
    /// memory.
    /// </summary>
    public unsafe class CManagedDCFDataValue : IDisposable
    {
        private CDCFDataValue* m_value;

        public CManagedDCFDataValue(CDCFDataValue* _value)
        {
            m_value = _value;
        }

        private void DisposeManaged()
        {
        }

        private void DisposeUnmanaged()
        {
        }

        /// <summary>
        /// Both branches call empty methods, so disposal releases nothing and the native value
        /// stays valid.
        /// </summary>
        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool _disposing)
        {
            if (!_disposing)
            {
                DisposeUnmanaged();
            }
            else
                DisposeManaged();
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
