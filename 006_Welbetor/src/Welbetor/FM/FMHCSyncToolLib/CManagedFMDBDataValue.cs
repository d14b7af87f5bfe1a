namespace Welbetor.FM.FMHCSyncToolLib
{
    /// <summary>
    /// Wraps a value of a native FieldMate DB parser without owning it.
    /// </summary>
    public unsafe class CManagedFMDBDataValue
    {
        private CFMDBDataValue* m_value;

        public CManagedFMDBDataValue(CFMDBDataValue* _value)
        {
            m_value = _value;
        }

        public CFMDBDataValue* GetUnManagedPointer()
        {
            return m_value;
        }
    }
}
