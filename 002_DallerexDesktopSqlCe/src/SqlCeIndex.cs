/*
 * Represents one index on a table, read from a fixed-size native record, and builds the SQL that
 * recreates or drops it. An index is a plain index, a unique constraint or a primary key; the two
 * latter kinds are written as ALTER TABLE constraints, while the first becomes CREATE INDEX or
 * DROP INDEX. The constructor reads only the name and flags; SqlCeTable.LoadIndexes fills Columns
 * afterwards, one column per record, and the command text depends on that list.
 */
using System;
using System.Text;

namespace Dallerex.DesktopSqlCe
{
    public class SqlCeIndex
    {
        private SqlCeTable m_table = null;
        private string m_strName;

        private bool m_bUnique = false;
        private bool m_bPrimary = false;
        private bool m_bConstraint = false;

        private SqlCeIndexColumnCollection m_arrColumns = new SqlCeIndexColumnCollection();

        public SqlCeIndex(SqlCeTable table, byte[] data, int iIndex)
        {
            // data holds many records, and iIndex is the byte offset of this record's start within
            // it.
            int iOffset = iIndex;

            m_table = table;

            // The name is read from the first 258 bytes (129 UTF-16 units) and padded with
            // NULs, which are trimmed below.
            m_strName = Encoding.Unicode.GetString(data, iOffset, 258);
            // The name and column name fields take 258 bytes each, 516 in all, so the three
            // Int32 flags sit at +516, +520 and +524 from the record start.
            iOffset += 258 * 2;
            // Trimming NULs leaves the name at its real length, for example "IX" rather than "IX"
            // followed by 127 NULs.
            m_strName = m_strName.TrimEnd(new char[] { '\0' });

            // Any nonzero Int32 counts as true.
            m_bUnique = BitConverter.ToInt32(data, iOffset) != 0;
            iOffset += 4;

            m_bPrimary = BitConverter.ToInt32(data, iOffset) != 0;
            iOffset += 4;

            m_bConstraint = BitConverter.ToInt32(data, iOffset) != 0;
        }

        /// <summary>
        /// Columns are listed in the order they were added. For a primary key PK on table T with
        /// column Id this gives ALTER TABLE "T" ADD CONSTRAINT "PK" PRIMARY KEY ("Id"); for a plain
        /// unique index IX on columns A ascending and B descending it gives CREATE UNIQUE INDEX
        /// "IX" ON "T" ("A" ASC, "B" DESC).
        /// </summary>
        public string CreateCommand
        {
            get
            {
                StringBuilder strCommand = new StringBuilder(1024);

                // The primary key flag wins over the constraint flag, and constraints carry no
                // sort order per column.
                if (m_bPrimary || m_bConstraint)
                {
                    // Alter table add constraint
                    strCommand.Append("ALTER TABLE \"");
                    strCommand.Append(m_table.Name);
                    strCommand.Append("\" ADD CONSTRAINT \"");
                    strCommand.Append(m_strName);

                    if (m_bPrimary)
                    {
                        strCommand.Append("\" PRIMARY KEY (");
                    }
                    else
                    {
                        strCommand.Append("\" UNIQUE (");
                    }

                    for (int i = 0; i < m_arrColumns.Count; i++)
                    {
                        SqlCeIndexColumn col = m_arrColumns[i];

                        if (i > 0)
                        {
                            strCommand.Append(", ");
                        }
                        strCommand.Append("\"");
                        strCommand.Append(col.Name);
                        strCommand.Append("\"");
                    }
                    strCommand.Append(")");
                }
                else
                {
                    // Create index
                    strCommand.Append("CREATE ");

                    if (m_bUnique)
                    {
                        strCommand.Append("UNIQUE ");
                    }

                    strCommand.Append("INDEX \"");
                    strCommand.Append(m_strName);
                    strCommand.Append("\" ON \"");
                    strCommand.Append(m_table.Name);
                    strCommand.Append("\" (");

                    for (int i = 0; i < m_arrColumns.Count; i++)
                    {
                        SqlCeIndexColumn col = m_arrColumns[i];

                        if (i > 0)
                        {
                            strCommand.Append(", ");
                        }

                        strCommand.Append("\"");
                        strCommand.Append(col.Name);
                        strCommand.Append("\" ");
                        // Any collation other than ASC is written as DESC.
                        if (col.Collation == Collation.ASC)
                        {
                            strCommand.Append("ASC");
                        }
                        else
                        {
                            strCommand.Append("DESC");
                        }
                    }
                    strCommand.Append(")");
                }

                return strCommand.ToString();
            }
        }

        /// <summary>
        /// Constraints are dropped by name through their table, plain indexes as table.index, for
        /// example DROP INDEX "T"."IX"; both branches leave the final quote to the shared append
        /// below.
        /// </summary>
        public string DropCommand
        {
            get
            {
                StringBuilder strCommand = new StringBuilder(1024);

                if (m_bPrimary || m_bConstraint)
                {
                    // Alter table drop constraint
                    strCommand.Append("ALTER TABLE \"");
                    strCommand.Append(m_table.Name);
                    strCommand.Append("\" DROP CONSTRAINT \"");
                    strCommand.Append(m_strName);
                }
                else
                {
                    // Drop index
                    strCommand.Append("DROP INDEX \"");
                    strCommand.Append(m_table.Name);
                    strCommand.Append("\".\"");
                    strCommand.Append(m_strName);
                }
                strCommand.Append("\"");

                return strCommand.ToString();
            }
        }

        public string Name
        {
            get
            {
                return m_strName;
            }
            // The device rename runs first, using the old name; if it fails, SqlCeException is
            // thrown and the object keeps its old name, so local state never gets ahead of the
            // database.
            set
            {
                SqlCeDatabase db = m_table.Database;

                if (!SqlCeApi.IndexRename(db.Pipe.PipePtr, m_table.Name, m_strName, value))
                {
                    throw SqlCeException.FromDevice(db.Pipe);
                }

                m_strName = value;
            }
        }

        public SqlCeTable Table
        {
            get
            {
                return m_table;
            }
        }

        /// <summary>
        /// Primary and IsPrimaryKey return the same flag, as do Unique and IsUnique.
        /// </summary>
        public bool Primary
        {
            get
            {
                return m_bPrimary;
            }
        }
        public bool IsPrimaryKey
        {
            get
            {
                return m_bPrimary;
            }
        }

        /// <summary>
        /// True for a unique constraint, which is separate from the unique flag a plain index may
        /// carry.
        /// </summary>
        public bool IsUniqueConstraint
        {
            get
            {
                return m_bConstraint;
            }
        }

        public bool Unique
        {
            get
            {
                return m_bUnique;
            }
        }
        public bool IsUnique
        {
            get
            {
                return m_bUnique;
            }
        }

        /// <summary>
        /// The same collection instance is returned each time, and SqlCeTable.LoadIndexes adds to
        /// it directly.
        /// </summary>
        public SqlCeIndexColumnCollection Columns
        {
            get
            {
                return m_arrColumns;
            }
        }

        public override string ToString()
        {
            return m_strName;
        }


    }; // class SqlCeIndex

} // namespace Dallerex.DesktopSqlCe
