namespace Welbetor.FM.FMHCSyncToolLib
{
    /// <summary>
    /// Wraps a value of a native DNS parser without owning it.
    /// </summary>
    public unsafe class CManagedUDtmDataValue
    {
        private CUDtmDataValue* m_value;

        public CManagedUDtmDataValue(CUDtmDataValue* _value)
        {
            m_value = _value;
        }

        public CUDtmDataValue* GetUnManagedPointer()
        {
            return m_value;
        }
    }
}
