namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// Transaction commit mode.
    /// </summary>
    public enum SqlCeTransactionCommitMode
    {
        /// <summary>
        /// Default is the zero value, so any unset commit mode falls back to it.
        /// </summary>
        Default,
        Flush
    }
}
