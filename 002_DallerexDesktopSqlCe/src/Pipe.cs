using System;

namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// The connection to the device. Requests go out through SqlCeApi; the device's answer waits on
    /// the pipe as one message until it is read.
    /// </summary>
    public class Pipe
    {
        private IntPtr m_ptr = IntPtr.Zero;

        public void Open()
        {
            if (IsOpen)
            {
                return;
            }
            m_ptr = SqlCeApi.PipeOpen();
            if (m_ptr == IntPtr.Zero)
            {
                throw new PipeException("Cannot connect to the device through RAPI: no device is connected.");
            }
        }

        public void Close()
        {
            if (IsOpen)
            {
                SqlCeApi.PipeClose(m_ptr);
                m_ptr = IntPtr.Zero;
            }
        }

        public bool IsOpen
        {
            get
            {
                return m_ptr != IntPtr.Zero;
            }
        }

        public IntPtr PipePtr
        {
            get
            {
                return m_ptr;
            }
        }

        public bool WaitForAny()
        {
            return SqlCeApi.PipeWait(m_ptr, -1);
        }

        public bool WaitFor(CommandCode code)
        {
            return SqlCeApi.PipeWait(m_ptr, (int) code);
        }

        /// <summary>
        /// Takes the pending message off the pipe: the first read gives its length (and takes an
        /// empty one), the second its bytes.
        /// </summary>
        public PipeMessage GetMessage()
        {
            int code = 0;
            int nLength = SqlCeApi.PipeRead(m_ptr, ref code, null, 0);
            if (nLength < 0)
            {
                throw new PipeException("No reply from device.");
            }
            byte[] data = new byte[nLength];
            if (nLength > 0)
            {
                SqlCeApi.PipeRead(m_ptr, ref code, data, nLength);
            }
            return new PipeMessage((CommandCode) code, data);
        }

        /// <summary>
        /// Takes the answer to a request that was sent: a SetResults message is thrown as the
        /// device's SqlCeException, any other code than the one expected as a PipeException.
        /// </summary>
        internal PipeMessage GetAnswer(bool bSent, CommandCode expected)
        {
            if (!bSent || !WaitForAny())
            {
                throw new PipeException("Timeout waiting for server reply.");
            }
            PipeMessage pm = GetMessage();
            if (pm.Code == CommandCode.SetResults)
            {
                throw new SqlCeException(pm);
            }
            if (pm.Code != expected)
            {
                throw new PipeException("Unexpected reply from device: " + pm.Code);
            }
            return pm;
        }
    }; // class Pipe
} // namespace Dallerex.DesktopSqlCe
