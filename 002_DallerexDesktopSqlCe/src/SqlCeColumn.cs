/*
 * Decodes one column from a fixed-layout schema record. Its values are read-only except for the
 * owning table and the primary-key mark, which are not in the record and are set afterwards. Text
 * fields are NUL-padded UTF-16 read by SqlCeConvert.GetString. The flags word yields nullability,
 * identity, and the fixed and long bits that go into SqlCeColumnType.
 */
using System;

namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// One column as read from the device's schema record (RawColSize bytes): name, default text,
    /// OLE DB type, size, precision, scale, flags, identity seed and increment.
    /// </summary>
    public class SqlCeColumn
    {
        /// <summary>
        /// These are bits of the flags word at +532; flags 9, for example, mean nullable and
        /// identity, but neither fixed nor long.
        /// </summary>
        private const int FlagNullable = 1;
        private const int FlagFixed = 2;
        private const int FlagLong = 4;
        private const int FlagIdentity = 8;

        private SqlCeTable m_table = null;
        private string m_strName;
        private string m_strDefault;
        private SqlCeColumnType m_type;
        private int m_nSize;
        private int m_nPrecision;
        private int m_nScale;
        private int m_nFlags;
        private long m_nSeed;
        private long m_nIncrement;
        private bool m_bPrimaryKey = false;

        /// <summary>
        /// Layout from iIndex: the name at +0 and the default at +258, each 258 bytes; then Int32
        /// values for type at +516, size +520, precision +524, scale +528 and flags +532; then
        /// Int64 seed at +536 and increment at +544, ending at +552. An array shorter than that
        /// makes the reads throw.
        /// </summary>
        public SqlCeColumn(byte[] data, int iIndex)
        {
            m_strName = SqlCeConvert.GetString(data, iIndex, 258);
            m_strDefault = SqlCeConvert.GetString(data, iIndex + 258, 258);
            m_nSize = BitConverter.ToInt32(data, iIndex + 520);
            m_nPrecision = BitConverter.ToInt32(data, iIndex + 524);
            m_nScale = BitConverter.ToInt32(data, iIndex + 528);
            m_nFlags = BitConverter.ToInt32(data, iIndex + 532);
            m_nSeed = BitConverter.ToInt64(data, iIndex + 536);
            m_nIncrement = BitConverter.ToInt64(data, iIndex + 544);
            // The type is built last because it needs the fixed and long bits from m_nFlags.
            m_type = new SqlCeColumnType((OleDbType) BitConverter.ToInt32(data, iIndex + 516),
                (m_nFlags & FlagFixed) != 0, (m_nFlags & FlagLong) != 0);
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
            set
            {
                m_table = value;
            }
        }

        public bool PrimaryKey
        {
            get
            {
                return m_bPrimaryKey;
            }
            set
            {
                m_bPrimaryKey = value;
            }
        }

        public SqlCeColumnType Type
        {
            get
            {
                return m_type;
            }
        }

        public int Size
        {
            get
            {
                return m_nSize;
            }
        }

        public int Precision
        {
            get
            {
                return m_nPrecision;
            }
        }

        public int Scale
        {
            get
            {
                return m_nScale;
            }
        }

        /// <summary>
        /// Seed and Increment are read from every record, whether or not this flag is set.
        /// </summary>
        public bool Identity
        {
            get
            {
                return (m_nFlags & FlagIdentity) != 0;
            }
        }

        public long Seed
        {
            get
            {
                return m_nSeed;
            }
        }

        public long Increment
        {
            get
            {
                return m_nIncrement;
            }
        }

        public string Default
        {
            get
            {
                return m_strDefault;
            }
        }

        public bool IsNullable
        {
            get
            {
                return (m_nFlags & FlagNullable) != 0;
            }
        }

        public override string ToString()
        {
            return m_strName;
        }
    }; // class SqlCeColumn
} // namespace Dallerex.DesktopSqlCe
