using System;
using System.Text;

namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// One message from the device: its code and bytes. The Read methods read on from the start.
    /// </summary>
    public class PipeMessage
    {
        private CommandCode m_code;
        private byte[] m_data;
        private int m_iPos = 0;

        public PipeMessage(CommandCode code, byte[] data)
        {
            m_code = code;
            m_data = data;
        }

        public CommandCode Code
        {
            get
            {
                return m_code;
            }
        }

        public byte[] Data
        {
            get
            {
                return m_data;
            }
        }

        public int Length
        {
            get
            {
                return m_data.Length;
            }
        }

        public int ReadInt32()
        {
            int n = BitConverter.ToInt32(m_data, m_iPos);
            m_iPos += 4;
            return n;
        }

        internal long ReadInt64()
        {
            long n = BitConverter.ToInt64(m_data, m_iPos);
            m_iPos += 8;
            return n;
        }

        internal double ReadDouble()
        {
            double d = BitConverter.ToDouble(m_data, m_iPos);
            m_iPos += 8;
            return d;
        }

        internal byte[] ReadBytes(int nCount)
        {
            byte[] bytes = new byte[nCount];
            Array.Copy(m_data, m_iPos, bytes, 0, nCount);
            m_iPos += nCount;
            return bytes;
        }

        /// <summary>
        /// An Int32 count of UTF-16 characters, then the characters.
        /// </summary>
        internal string ReadString()
        {
            return Encoding.Unicode.GetString(ReadBytes(ReadInt32() * 2));
        }

        /// <summary>
        /// The UTF-16 text from here to the end of the message.
        /// </summary>
        internal string ReadRest()
        {
            return Encoding.Unicode.GetString(ReadBytes(m_data.Length - m_iPos));
        }
    }; // class PipeMessage
} // namespace Dallerex.DesktopSqlCe
