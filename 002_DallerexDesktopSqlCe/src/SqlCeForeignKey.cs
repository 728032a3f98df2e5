using System;

namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// A foreign key of a table, from the first record of its column pairs: the constraint's name
    /// at +0 and the referenced table at +516. The owning table adds the column pairs.
    /// </summary>
    public class SqlCeForeignKey
    {
        private SqlCeTable m_table;
        private SqlCeTable m_refTable;
        private string m_strName;

        private SqlCeColumnCollection m_arrPKColumns = new SqlCeColumnCollection();
        private SqlCeColumnCollection m_arrFKColumns = new SqlCeColumnCollection();

        public SqlCeForeignKey(SqlCeTable table, byte[] data, int iIndex)
        {
            m_table = table;
            m_strName = SqlCeConvert.GetString(data, iIndex, 258);

            // A key that refers to a table being loaded, its own included, shares that table's
            // schema, so that keys in a cycle load each table once.
            string strRefTable = SqlCeConvert.GetString(data, iIndex + 516, 258);
            m_refTable = table.Database.LoadingTables.Find(t => string.Equals(t.Name, strRefTable, StringComparison.OrdinalIgnoreCase))
                         ?? new SqlCeTable(table.Database, strRefTable);
        }

        public string Name
        {
            get
            {
                return m_strName;
            }
        }

        public SqlCeTable Table
        {
            get
            {
                return m_table;
            }
        }

        public SqlCeTable RefTable
        {
            get
            {
                return m_refTable;
            }
        }

        /// <summary>
        /// The referenced table's columns, paired in order with FKColumns.
        /// </summary>
        public SqlCeColumnCollection PKColumns
        {
            get
            {
                return m_arrPKColumns;
            }
        }

        public SqlCeColumnCollection FKColumns
        {
            get
            {
                return m_arrFKColumns;
            }
        }

        public override string ToString()
        {
            return m_strName;
        }
    }; // class SqlCeForeignKey
} // namespace Dallerex.DesktopSqlCe
