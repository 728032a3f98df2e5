/*
 * Defines the table copy status values and the delegate signature that handlers of table copy
 * events must match.
 */
using System;

namespace Dallerex.DesktopSqlCe
{
    public enum TableCopyStatus
    {
        Done,
        Error,
        Progress
    }

    public delegate void SqlCeTableCopyEventHandler(object sender, SqlCeTableCopyEventArgs e);
}
