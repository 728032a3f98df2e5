/*
 * Holds a table's columns in the order they are added and lets callers fetch one by position or by
 * name, where names match regardless of letter case through Find.
 */
using System;
using System.Collections.Generic;
using System.Collections;

namespace Dallerex.DesktopSqlCe
{
    public class SqlCeColumnCollection : IEnumerable
    {
        private List<SqlCeColumn> m_list = new List<SqlCeColumn>(64);

        public SqlCeColumnCollection()
        {

        }

        public void Clear()
        {
            m_list.Clear();
        }
        public void Add(SqlCeColumn column)
        {
            m_list.Add(column);
        }

        public SqlCeColumn this[int iIndex]
        {
            get
            {
                return m_list[iIndex];
            }
        }
        public SqlCeColumn this[string strColName]
        {
            get
            {
                int i = Find(strColName);
                // Find returns -1 for an unknown name, so this indexer throws
                // ArgumentOutOfRangeException from the list instead of returning null; check
                // Contains first when a name may be absent.
                return m_list[i];
            }
        }

        public int Find(string strColumnName)
        {
            for (int i = 0; i < m_list.Count; i++)
            {
                // Both sides are lowercased, so "ID" matches "id"; with repeated names the first
                // one wins.
                if (strColumnName.ToLower() == m_list[i].Name.ToLower())
                {
                    return i;
                }
            }
            return -1;
        }
        public bool Contains(string strColumnName)
        {
            return (Find(strColumnName) != -1);
        }

        public int Count
        {
            get
            {
                return m_list.Count;
            }
        }

        public IEnumerator GetEnumerator()
        {
            // Collection holds SqlCeColumns, so use the enumerator from List<SqlCeColumn>
            return m_list.GetEnumerator();
        }

    }; // class SqlCeColumnCollection

} // namespace Dallerex.DesktopSqlCe
