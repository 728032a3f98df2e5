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
                return this[FindIndex(index => string.Equals(index.Name, strName, StringComparison.OrdinalIgnoreCase))];
            }
        }

        public bool Contains(string strName)
        {
            return Exists(index => string.Equals(index.Name, strName, StringComparison.OrdinalIgnoreCase));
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
