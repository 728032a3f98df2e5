using System;
using System.Collections.Generic;

namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// The rows of a query, read from the device's Rowset message: the column names, then each
    /// row's values, each a tag (0 NULL, 1 Int64, 2 Double, 3 text, 4 bytes) and its data.
    /// </summary>
    public class SqlCeDataReader
    {
        private string[] m_arrNames;
        private List<object[]> m_rows = new List<object[]>();
        private int m_iRow = -1;

        public SqlCeDataReader(PipeMessage pm)
        {
            m_arrNames = new string[pm.ReadInt32()];
            for (int i = 0; i < m_arrNames.Length; i++)
            {
                m_arrNames[i] = pm.ReadString();
            }

            int nRows = pm.ReadInt32();
            for (int r = 0; r < nRows; r++)
            {
                object[] row = new object[m_arrNames.Length];
                for (int i = 0; i < row.Length; i++)
                {
                    switch (pm.ReadInt32())
                    {
                        case 0: row[i] = DBNull.Value; break;
                        case 1: row[i] = pm.ReadInt64(); break;
                        case 2: row[i] = pm.ReadDouble(); break;
                        case 3: row[i] = pm.ReadString(); break;
                        default: row[i] = pm.ReadBytes(pm.ReadInt32()); break;
                    }
                }
                m_rows.Add(row);
            }
        }

        /// <summary>
        /// Moves to the next row; false after the last.
        /// </summary>
        public bool Read()
        {
            if (m_iRow < m_rows.Count)
            {
                m_iRow++;
            }
            return m_iRow < m_rows.Count;
        }

        public int FieldCount
        {
            get
            {
                return m_arrNames.Length;
            }
        }

        public string GetName(int iColumn)
        {
            return m_arrNames[iColumn];
        }

        /// <summary>
        /// The current row's value of a column found by name without regard to case; DBNull for
        /// NULL. An unknown column throws IndexOutOfRangeException.
        /// </summary>
        public object this[string strColumnName]
        {
            get
            {
                for (int i = 0; i < m_arrNames.Length; i++)
                {
                    if (string.Equals(m_arrNames[i], strColumnName, StringComparison.OrdinalIgnoreCase))
                    {
                        return m_rows[m_iRow][i];
                    }
                }
                throw new IndexOutOfRangeException(strColumnName);
            }
        }
    }; // class SqlCeDataReader
} // namespace Dallerex.DesktopSqlCe
