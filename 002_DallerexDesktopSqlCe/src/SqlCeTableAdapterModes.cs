/*
 * Declares the option enums that choose how a table adapter fills data and how it updates it.
 */
namespace Dallerex.DesktopSqlCe
{
    public enum SqlCeTableAdapterFillMode
    {
        Bulk,
        Batch,
        Line
    }
    public enum SqlCeTableAdapterUpdateMode
    {
        RoundTrip,
        DeviceOnly
    }
}
