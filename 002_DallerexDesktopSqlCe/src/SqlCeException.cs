using System;

namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// An error that the device reported in a SetResults message: an Int32 error code, then the
    /// error text, which is the exception's message.
    /// </summary>
    public class SqlCeException : Exception
    {
        public SqlCeException(PipeMessage pm) : base(ErrorText(pm))
        {
        }

        private static string ErrorText(PipeMessage pm)
        {
            pm.ReadInt32();
            return pm.ReadRest();
        }

        /// <summary>
        /// The error that the device left on the pipe for a request that failed.
        /// </summary>
        public static SqlCeException FromDevice(Pipe pipe)
        {
            if (!pipe.WaitFor(CommandCode.SetResults))
            {
                throw new PipeException("The device reported a failure without an error.");
            }
            return new SqlCeException(pipe.GetMessage());
        }
    }; // class SqlCeException
} // namespace Dallerex.DesktopSqlCe
