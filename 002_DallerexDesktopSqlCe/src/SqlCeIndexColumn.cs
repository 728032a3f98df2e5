using System;

namespace Dallerex.DesktopSqlCe
{
    public enum Collation
    {
        ASC,
        DESC
    }

    /// <summary>
    /// One column of an index, from the index record that starts at iIndex: the column name at
    /// +258 and the collation at +528.
    /// </summary>
    public class SqlCeIndexColumn
    {
        private string m_strName;
        private Collation m_collation;

        public SqlCeIndexColumn(SqlCeIndex index, byte[] data, int iIndex)
        {
            m_strName = SqlCeConvert.GetString(data, iIndex + 258, 258);
            m_collation = (Collation) BitConverter.ToInt32(data, iIndex + 528);
        }

        public string Name
        {
            get
            {
                return m_strName;
            }
        }

        public Collation Collation
        {
            get
            {
                return m_collation;
            }
        }

        public override string ToString()
        {
            return m_strName;
        }
    }; // class SqlCeIndexColumn
} // namespace Dallerex.DesktopSqlCe
