using System;
using System.Runtime.InteropServices;

namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// A table opened on the device. The native rowset starts with its HRESULT.
    /// </summary>
    public class SqlCeRowset
    {
        private IntPtr m_ptr;

        public SqlCeRowset(SqlCeDatabase db, IntPtr ptrRowset)
        {
            m_ptr = ptrRowset;
        }

        public int HResult
        {
            get
            {
                return Marshal.ReadInt32(m_ptr);
            }
        }
    }; // class SqlCeRowset
} // namespace Dallerex.DesktopSqlCe
