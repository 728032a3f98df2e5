using System;
using System.Runtime.InteropServices;

namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// A table opened on the device. The native rowset starts with its HRESULT.
    /// </summary>
    public class SqlCeRowset
    {
        private SqlCeDatabase m_db;
        private IntPtr m_ptr;

        public SqlCeRowset(SqlCeDatabase db, IntPtr ptrRowset)
        {
            m_db = db;
            m_ptr = ptrRowset;
        }

        public int HResult
        {
            get
            {
                return Marshal.ReadInt32(m_ptr);
            }
        }

        public SqlCeDatabase Database
        {
            get
            {
                return m_db;
            }
        }
    }; // class SqlCeRowset
} // namespace Dallerex.DesktopSqlCe
