using System;

namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// The link to the device failed: no device, a closed pipe, or an answer that was not expected.
    /// </summary>
    public class PipeException : Exception
    {
        public PipeException(string strMessage) : base(strMessage)
        {
        }
    }
}
