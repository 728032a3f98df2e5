using System.Collections.Generic;

namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// A database on the device, opened at its device path through a connected pipe.
    /// </summary>
    public class SqlCeDatabase
    {
        private Pipe m_pipe;
        private List<SqlCeTable> m_arrLoading = new List<SqlCeTable>();

        public SqlCeDatabase(Pipe pipe, string strPath)
        {
            m_pipe = pipe;
            if (!m_pipe.IsOpen)
            {
                throw new PipeException("Pipe not open.");
            }
            m_pipe.GetAnswer(SqlCeApi.DatabaseOpen(m_pipe.PipePtr, strPath), CommandCode.Reply);
        }

        public Pipe Pipe
        {
            get
            {
                return m_pipe;
            }
        }

        /// <summary>
        /// The tables whose foreign keys are being loaded; the keys that refer to them share them.
        /// </summary>
        internal List<SqlCeTable> LoadingTables
        {
            get
            {
                return m_arrLoading;
            }
        }
    }; // class SqlCeDatabase
} // namespace Dallerex.DesktopSqlCe
