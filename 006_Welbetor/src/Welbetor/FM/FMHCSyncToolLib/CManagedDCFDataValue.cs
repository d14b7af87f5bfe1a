using System;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Welbetor.FM.FMHCSyncToolLib
{
    /// <summary>
    /// Wraps a native DCF value pointer. A value handed out by a parser is not owned, and disposing
    /// never frees it; a value made from its fields is owned and freed on disposal.
    /// </summary>
    public unsafe class CManagedDCFDataValue : IDisposable
    {
        private CDCFDataValue* m_value;
        private bool m_owned;

        public CManagedDCFDataValue(CDCFDataValue* _value)
        {
            m_value = _value;
        }

        /// <summary>
        /// A new value of record _index and data code _dataCode, to give to SetData.
        /// </summary>
        public CManagedDCFDataValue(int _index, int _dataCode, byte[] _data)
        {
            m_value = (CDCFDataValue*)Module1.@new((uint)sizeof(CDCFDataValue));
            m_owned = true;
            m_value->m_value.m_index = _index;
            m_value->m_value.m_dataCode = _dataCode;
            Module1.SetBytes(&m_value->m_value.m_data, _data);
        }

        ~CManagedDCFDataValue()
        {
            Dispose(false);
        }

        public CDCFDataValue* GetUnManagedPointer()
        {
            return m_value;
        }

        private void DisposeManaged()
        {
            DisposeUnmanaged();
        }

        private void DisposeUnmanaged()
        {
            if (m_owned && m_value != null)
            {
                Module1.FreeText(&m_value->m_value.m_data);
                Module1.delete(m_value);
                m_value = null;
            }
        }

        /// <summary>
        /// Frees the value only when this wrapper made it; a parser's value stays valid.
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
