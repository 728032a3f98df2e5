namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// OLE DB's DBTYPE codes for the column types the device knows.
    /// </summary>
    public enum OleDbType
    {
        I2 = 2,
        I4 = 3,
        R4 = 4,
        R8 = 5,
        CY = 6,
        BOOL = 11,
        UI1 = 17,
        I8 = 20,
        GUID = 72,
        BYTES = 128,
        WSTR = 130,
        NUMERIC = 131,
        DBTIMESTAMP = 135
    }
}
