using System.Text;

namespace std
{
    /// <summary>
    /// A narrow (UTF-8), zero-terminated copy of a managed string, held inside the struct itself so
    /// that Data stays valid as long as the struct lives on the caller's stack. A string that does
    /// not fit is kept empty, so a file call with it fails instead of reaching another file.
    /// </summary>
    internal unsafe struct String161
    {
        private const int Capacity = 4 * 260 + 1;

        private fixed byte m_data[Capacity];

        public String161(string _text)
        {
            this = default(String161);
            byte[] bytes = Encoding.UTF8.GetBytes(_text ?? "");
            int length = bytes.Length < Capacity ? bytes.Length : 0;
            fixed (byte* data = m_data)
            {
                for (int i = 0; i < length; ++i)
                    data[i] = bytes[i];
                data[length] = 0;
            }
        }

        public byte* Data()
        {
            fixed (byte* data = m_data)
            {
                return data;
            }
        }
    }
}
