namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// The kind of a message that the device sends back through the pipe.
    /// </summary>
    public enum CommandCode
    {
        Reply = 1,
        SetResults = 2,
        SchemaTableInfo = 3,
        Rowset = 4
    }
}
