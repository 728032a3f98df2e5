/*
 * Sends a database repair request over a pipe and waits for the single reply, turning an error
 * report or a missing reply into an exception.
 */
namespace Dallerex.DesktopSqlCe
{
	public class SqlCeEngine
	{
        private Pipe m_pipe = null;

		public SqlCeEngine(Pipe pipe)
		{
            m_pipe = pipe;
		}

        public void Repair(string strSource, string strDest, SqlCeRepairOption nRepair)
        {
            // A zero return from the native call and a failed wait are both reported as a timeout;
            // a SetResults message carries the device error for SqlCeException, Reply means
            // success, and any other code throws PipeException.
            if (SqlCeApi.RepairDatabase3(m_pipe.PipePtr, strSource, strDest, (int) nRepair) != 0)
            {
                if (m_pipe.WaitForAny())
                {
                    PipeMessage pm = m_pipe.GetMessage();

                    if (pm.Code == CommandCode.SetResults)
                    {
                        throw new SqlCeException(pm);
                    }
                    else if (pm.Code != CommandCode.Reply)
                    {
                        throw new PipeException("Unexpected reply from device: " + pm.Code);
                    }
                }
                else
                {
                    throw new PipeException("Timeout waiting for server reply.");
                }
            }
            else
            {
                throw new PipeException("Timeout waiting for server reply.");
            }
        }

    }; // class SqlCeEngine
} // namespace Dallerex.DesktopSqlCe
