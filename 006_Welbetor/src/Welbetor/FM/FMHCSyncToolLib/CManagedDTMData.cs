namespace Welbetor.FM.FMHCSyncToolLib
{
    /// <summary>
    /// Device data for SetData of the DTM text parser; wraps a native object without owning it.
    /// </summary>
    public unsafe class CManagedDBTxtDeviceData
    {
        private CFMDTMTxtDeviceData* m_data;

        public CManagedDBTxtDeviceData(CFMDTMTxtDeviceData* _data)
        {
            m_data = _data;
        }

        public CFMDTMTxtDeviceData* GetUnManagedPointer()
        {
            return m_data;
        }
    }

    /// <summary>
    /// A parameter for SetData of the DTM text parser; wraps a native object without owning it.
    /// </summary>
    public unsafe class CManagedDBTxtParameterData
    {
        private CFMDTMTxtParameterData* m_data;

        public CManagedDBTxtParameterData(CFMDTMTxtParameterData* _data)
        {
            m_data = _data;
        }

        public CFMDTMTxtParameterData* GetUnManagedPointer()
        {
            return m_data;
        }
    }

    /// <summary>
    /// Device data for SetData of the DTM XML parser; wraps a native object without owning it.
    /// </summary>
    public unsafe class CManagedDBXmlDeviceData
    {
        private CFMDTMXmlDeviceData* m_data;

        public CManagedDBXmlDeviceData(CFMDTMXmlDeviceData* _data)
        {
            m_data = _data;
        }

        public CFMDTMXmlDeviceData* GetUnManagedPointer()
        {
            return m_data;
        }
    }

    /// <summary>
    /// A parameter for SetData of the DTM XML parser; wraps a native object without owning it.
    /// </summary>
    public unsafe class CManagedDBXmlParameterData
    {
        private CFMDTMXmlParameterData* m_data;

        public CManagedDBXmlParameterData(CFMDTMXmlParameterData* _data)
        {
            m_data = _data;
        }

        public CFMDTMXmlParameterData* GetUnManagedPointer()
        {
            return m_data;
        }
    }
}
