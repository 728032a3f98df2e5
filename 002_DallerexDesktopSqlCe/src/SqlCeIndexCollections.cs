using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// An index's columns, in the order of the index.
    /// </summary>
    public class SqlCeIndexColumnCollection : List<SqlCeIndexColumn>
    {
    }

    /// <summary>
    /// A table's indexes or unique constraints. Lookup by name ignores case and compares the
    /// current names, so a renamed index is found by its new name.
    /// </summary>
    public class SqlCeIndexCollection : List<SqlCeIndex>
    {
        /// <summary>
        /// An unknown name throws ArgumentOutOfRangeException, as SqlCeColumnCollection does.
        /// </summary>
        public SqlCeIndex this[string strName]
        {
            get
            {
                return this[FindName(strName)];
            }
        }

        /// <summary>
        /// Returns the position of the first index with this name, ignoring case, or -1.
        /// </summary>
        private int FindName(string strName)
        {
            return FindIndex(index => string.Equals(index.Name, strName, StringComparison.OrdinalIgnoreCase));
        }

        public bool Contains(string strName)
        {
            return (FindName(strName) != -1);
        }
    }

    /// <summary>
    /// A table's foreign keys. Lookup by name ignores case.
    /// </summary>
    public class SqlCeForeignKeyCollection : KeyedCollection<string, SqlCeForeignKey>
    {
        public SqlCeForeignKeyCollection() : base(StringComparer.OrdinalIgnoreCase)
        {
        }

        protected override string GetKeyForItem(SqlCeForeignKey key)
        {
            return key.Name;
        }
    }
} // namespace Dallerex.DesktopSqlCe
