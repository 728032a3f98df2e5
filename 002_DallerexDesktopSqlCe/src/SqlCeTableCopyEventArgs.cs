using System;

namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// The arguments of SqlCeTableCopyEventHandler.
    /// </summary>
    public class SqlCeTableCopyEventArgs : EventArgs
    {
    }
}
