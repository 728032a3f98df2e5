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
    /// A table's indexes or unique constraints. Lookup by name ignores case.
    /// </summary>
    public class SqlCeIndexCollection : KeyedCollection<string, SqlCeIndex>
    {
        public SqlCeIndexCollection() : base(StringComparer.OrdinalIgnoreCase)
        {
        }

        protected override string GetKeyForItem(SqlCeIndex index)
        {
            return index.Name;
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
