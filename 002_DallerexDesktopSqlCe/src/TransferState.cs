using System.Data;

namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// Represents the state of DataTable transfer to the server table during an Update operation.
    /// </summary>
    public enum TransferState
    {
        /// <summary>
        /// The DataTable is filled with rows from server table.
        /// </summary>
        Filled,
        /// <summary>
        /// The DataTable Insert/Update commands are proceeding.
        /// </summary>
        Updating,
        /// <summary>
        /// After Insert/Update operation completed.
        /// </summary>
        Updated
    }
}
