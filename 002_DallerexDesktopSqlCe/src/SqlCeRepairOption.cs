namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// What the device does with rows it cannot read while repairing a database.
    /// </summary>
    public enum SqlCeRepairOption
    {
        DeleteCorruptedRows,
        RecoverCorruptedRows
    }
}
