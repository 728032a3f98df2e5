/*
 * Represents one table of a database reached through a pipe: it opens rowsets, renames the table
 * on the device, loads its columns, indexes and foreign keys from a schema message, and writes
 * CREATE TABLE and DROP TABLE text. LoadSchema asks the native side for the schema, waits for the
 * SchemaTableInfo reply and hands its byte array to the three loaders, which cut it into
 * fixed-size records. The collections stay empty, and PrimaryKey null, until LoadSchema has run.
 * Loading foreign keys may load the schema of the referenced table as well.
 */
using System;
using System.Text;

namespace Dallerex.DesktopSqlCe
{
    public class SqlCeTable
    {
        // Size in bytes of structures sent by native code
        private const int RawColSize = 552;
        /// <summary>
        /// Each size is the byte stride between consecutive records of its kind; a record's offset
        /// is the block offset plus size times index.
        /// </summary>
        private const int RawIdxSize = 536;
        private const int RawFkySize = 1812;

        private SqlCeDatabase m_db;
        private string m_strName;

        private SqlCeColumnCollection m_arrColumn;

        /// <summary>
        /// Null when the table has no primary key or the schema has not been loaded.
        /// </summary>
        private SqlCeIndex m_primaryKey;
        private SqlCeIndexCollection m_arrIndex;
        private SqlCeIndexCollection m_arrUnique;

        private SqlCeForeignKeyCollection m_arrForKey;

        public SqlCeTable(SqlCeDatabase db, string strName)
        {
            m_db = db;
            m_strName = strName;

            m_arrColumn = new SqlCeColumnCollection();
            m_arrIndex = new SqlCeIndexCollection();
            m_arrUnique = new SqlCeIndexCollection();
            m_arrForKey = new SqlCeForeignKeyCollection();
        }

        /// <summary>
        /// strIndex names the index the rowset is opened on; Open() passes an empty string. A null
        /// pointer or a negative HResult on the new rowset both turn into SqlCeException built from
        /// the device.
        /// </summary>
        public SqlCeRowset Open(string strIndex)
        {
            if (!m_db.Pipe.IsOpen)
            {
                throw new PipeException("Pipe not open.");
            }
            IntPtr ptrRowset;

            int iErr = 0;
            ptrRowset = SqlCeApi.TableOpen(m_db.Pipe.PipePtr, m_strName, strIndex, ref iErr);

            if (ptrRowset == IntPtr.Zero)
            {
                throw SqlCeException.FromDevice(m_db.Pipe);
            }

            SqlCeRowset rowset = new SqlCeRowset(m_db, ptrRowset);

            if (rowset.HResult < 0)
            {
                throw SqlCeException.FromDevice(m_db.Pipe);
            }

            // Return SqlCeRowset object
            return rowset;
        }

        public SqlCeRowset Open()
        {
            return Open("");
        }

        /// <summary>
        ///     Get/Set the name of this table
        /// </summary>
        public string Name
        {
            get
            {
                return m_strName;
            }
            set
            {
                if (!m_db.Pipe.IsOpen)
                {
                    throw new PipeException("Pipe not open.");
                }

                if (!SqlCeApi.TableRename(m_db.Pipe.PipePtr, m_strName, value))
                {
                    throw SqlCeException.FromDevice(m_db.Pipe);
                }
                m_strName = value;
            }
        }

        public SqlCeColumnCollection Columns
        {
            get
            {
                return m_arrColumn;
            }
        }

        public SqlCeIndexCollection Indexes
        {
            get
            {
                return m_arrIndex;
            }
        }

        public SqlCeIndexCollection UniqueConstraints
        {
            get
            {
                return m_arrUnique;
            }
        }

        public SqlCeForeignKeyCollection ForeignKeys
        {
            get
            {
                return m_arrForKey;
            }
        }

        public SqlCeIndex PrimaryKey
        {
            get
            {
                return m_primaryKey;
            }
        }

        public SqlCeDatabase Database
        {
            get
            {
                return m_db;
            }
        }

        /// <summary>
        /// Column i starts at nOffset + 552 * i, so with nOffset 24 the third column (i = 2) starts
        /// at byte 1128. Each column gets this table as its Table.
        /// </summary>
        private void LoadColumns(byte[] data, int nColumns, int nOffset)
        {
            m_arrColumn.Clear();
            for (int i = 0; i < nColumns; i++)
            {
                SqlCeColumn column = new SqlCeColumn(data, nOffset + SqlCeTable.RawColSize * i);

                column.Table = this;
                m_arrColumn.Add(column);
            }
        }

        /// <summary>
        /// The native side sends one record per index column, so a two-column index arrives as two
        /// records with the same name. The first record with a new name builds the SqlCeIndex,
        /// taking its flags from that record, and every record then adds its column, so the column
        /// order follows the record order.
        /// </summary>
        private void LoadIndexes(byte[] data, int nIndexes, int nOffset)
        {
            m_arrIndex.Clear();
            m_arrUnique.Clear();

            m_primaryKey = null;

            if (nIndexes <= 0)
            {
                return;
            }

            for (int i = 0; i < nIndexes; i++)
            {
                int iOffset = nOffset + SqlCeTable.RawIdxSize * i;

                string strName = System.Text.Encoding.Unicode.GetString(data, iOffset, 258).TrimEnd(new char[] { '\0' });

                SqlCeIndex index;

                // Existing indexes are found by name across all three groups, so a later record
                // for a primary key joins m_primaryKey rather than making a second index.
                if (m_arrIndex.Contains(strName))
                {
                    index = m_arrIndex[strName];
                }
                else if (m_arrUnique.Contains(strName))
                {
                    index = m_arrUnique[strName];
                }
                else if (m_primaryKey != null && m_primaryKey.Name == strName)
                {
                    index = m_primaryKey;
                }
                else
                {
                    index = new SqlCeIndex(this, data, iOffset);
                    // The unique-constraint flag is tested before the primary flag, so a record
                    // with both set is filed as a unique constraint.
                    if (index.IsUniqueConstraint)
                    {
                        m_arrUnique.Add(index);
                    }
                    else if (index.IsPrimaryKey)
                    {
                        m_primaryKey = index;
                    }
                    else
                    {
                        m_arrIndex.Add(index);
                    }
                }

                // First 258 bytes make the index name
                // A member in SqlCeIndex already loaded this
                // We just need the index column data

                SqlCeIndexColumn col = new SqlCeIndexColumn(index, data, iOffset);
                index.Columns.Add(col);

                // Flagging key columns needs the columns already loaded, which is why LoadSchema
                // calls LoadColumns first; a key column missing from the list is skipped.
                if (index.Primary && m_arrColumn.Contains(col.Name))
                {
                    // If it's the primary key, flag the column
                    SqlCeColumn column = m_arrColumn[col.Name];
                    column.PrimaryKey = true;
                }
            }
        }

        /// <summary>
        /// Each 1812-byte record holds one column pair of a foreign key: the key name at +0, the
        /// referenced column name at +1290 and the foreign-key column name at +1548, each read as
        /// 258 bytes. Records sharing a key name are merged, as for indexes.
        /// </summary>
        private void LoadForeignKeys(byte[] data, int nCount, int nOffset)
        {
            m_arrForKey.Clear();

            if (nCount <= 0)
            {
                return;
            }

            for (int i = 0; i < nCount; i++)
            {
                int iOffset = nOffset + SqlCeTable.RawFkySize * i;

                string strKeyName = SqlCeConvert.GetString(data, iOffset, 258);

                SqlCeForeignKey key;

                if (m_arrForKey.Contains(strKeyName))
                {
                    key = m_arrForKey[strKeyName];
                }
                else
                {
                    key = new SqlCeForeignKey(this, data, iOffset);
                    m_arrForKey.Add(key);
                }

                iOffset += 1290;

                string strRefColName;

                strRefColName = SqlCeConvert.GetString(data, iOffset, 258);

                // An empty column list is taken to mean the referenced table's schema is not
                // loaded yet, so it is loaded here before its column is looked up by name.
                if (key.RefTable.Columns.Count == 0)
                {
                    key.RefTable.LoadSchema();
                }

                // A column name that is missing makes the collection indexer throw, so both
                // tables' columns must be loaded by now; this table's were loaded by LoadColumns.
                key.PKColumns.Add(key.RefTable.Columns[strRefColName]);

                iOffset += 258;

                string strFKColName;

                strFKColName = SqlCeConvert.GetString(data, iOffset, 258);
                key.FKColumns.Add(key.Table.Columns[strFKColName]);
            }
        }

        /// <summary>
        /// Nothing changes when WaitFor returns false: the method returns without error and the
        /// collections keep their earlier contents.
        /// </summary>
        public void LoadSchema()
        {
            Pipe pipe = m_db.Pipe;

            if (!pipe.IsOpen)
            {
                throw new PipeException("Pipe not open.");
            }

            if (!SqlCeApi.GetTableSchemaInfo(pipe.PipePtr, m_strName))
            {
                throw new ApplicationException("GetTableSchemaInfo failed.");
            }

            if (pipe.WaitFor(CommandCode.SchemaTableInfo))
            {
                PipeMessage pm = pipe.GetMessage();

                // The header is six Int32 values, 24 bytes: a count and a byte offset for each of
                // columns, indexes and foreign keys.
                int nColumns = pm.ReadInt32();
                int nColOffset = pm.ReadInt32();
                int nIndexes = pm.ReadInt32();
                int nIdxOffset = pm.ReadInt32();
                int nForeignKeys = pm.ReadInt32();
                int nFkyOffset = pm.ReadInt32();

                // A message of 24 bytes or fewer holds no records, so it is rejected before the
                // loaders index into the data.
                if (pm.Length <= 24)
                {
                    throw new ApplicationException("Invalid SchemaTableInfo structure size.");
                }

                LoadColumns(pm.Data, nColumns, nColOffset);
                LoadIndexes(pm.Data, nIndexes, nIdxOffset);
                // The table stays in the database's LoadingTables list only while its foreign keys
                // are resolved; the finally removes it even when that throws.
                m_db.LoadingTables.Add(this);
                try
                {
                    LoadForeignKeys(pm.Data, nForeignKeys, nFkyOffset);
                }
                finally
                {
                    m_db.LoadingTables.Remove(this);
                }
            }
        }

        public string CreateCommand
        {
            get
            {
                return NamedCreateCommand(m_strName);
            }
        }
        public string DropCommand
        {
            get
            {
                StringBuilder strCommand = new StringBuilder(1024);

                strCommand.Append("DROP TABLE \"");
                strCommand.Append(m_strName);
                strCommand.Append("\"");

                return strCommand.ToString();
            }
        }

        /// <summary>
        /// Builds the CREATE TABLE text under any name, so the same columns can be scripted into a
        /// differently named table; indexes and keys are not included.
        /// </summary>
        public string NamedCreateCommand(string strTableName)
        {
            StringBuilder strCommand = new StringBuilder(16384);

            strCommand.Append("CREATE TABLE \"");
            strCommand.Append(strTableName);
            strCommand.Append("\" (\r\n");

            for (int i = 0; i < m_arrColumn.Count; i++)
            {
                SqlCeColumn col = m_arrColumn[i];

                if (i > 0)
                {
                    strCommand.Append(",\r\n");
                }

                strCommand.Append("\"");
                strCommand.Append(col.Name);
                strCommand.Append("\" ");

                // SQL type name
                // ==============================

                strCommand.Append(col.Type.SqlTypeName);

                // SQL type name arguments length(n) or precision(n,d)
                // ==============================
                switch (col.Type.NumArgs)
                {
                    // Case 1 writes col.Size, so an nvarchar column of size 100 gives
                    // nvarchar(100); case 2 gives for example numeric(10,2); types with no
                    // arguments write nothing.
                    case 1:
                        // string or binary size
                        strCommand.Append("(");
                        strCommand.Append(col.Size);
                        strCommand.Append(")");
                        break;

                    case 2:
                        // Decimal precision and scale
                        strCommand.Append("(");
                        strCommand.Append(col.Precision);
                        strCommand.Append(",");
                        strCommand.Append(col.Scale);
                        strCommand.Append(")");
                        break;
                }
                strCommand.Append(" ");

                // Identity values or defaults
                // ==============================

                if (col.Identity)
                {
                    // Identity takes precedence over a default, so an identity column never gets
                    // DEFAULT. For an int identity column Id that is not nullable the line reads
                    // "Id" int IDENTITY(1,1) NOT NULL followed by a space.
                    strCommand.Append("IDENTITY(");
                    strCommand.Append(col.Seed);
                    strCommand.Append(",");
                    strCommand.Append(col.Increment);
                    strCommand.Append(") ");
                }
                else if (col.Default.Length > 0)
                {
                    strCommand.Append("DEFAULT ");
                    strCommand.Append(col.Default);
                    strCommand.Append(" ");
                }

                // NOT NULL
                // ==============================
                if (!col.IsNullable)
                {
                    strCommand.Append("NOT NULL ");
                }
            }

            // Columns are joined by a comma and CRLF and each ends with a space, so the text ends
            // with a space before the closing parenthesis.
            strCommand.Append(")");

            return strCommand.ToString();
        }


        public override string ToString()
        {
            return m_strName;
        }
    }; // class SqlCeTable
}
