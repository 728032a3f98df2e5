using System.Data;
using System.Data.Common;

namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// A connection to a database on the device. The connection string names the database's
    /// device path as "Data source=\My Documents\farm.sdf".
    /// </summary>
    public class SqlCeConnection
    {
        private License m_license;
        private string m_strConnectionString = "";
        private Pipe m_pipe = new Pipe();
        private SqlCeDatabase m_db = null;

        public License License
        {
            get
            {
                return m_license;
            }
            set
            {
                m_license = value;
            }
        }

        public string ConnectionString
        {
            get
            {
                return m_strConnectionString;
            }
            set
            {
                m_strConnectionString = value;
            }
        }

        /// <summary>
        /// Connects to the device (PipeException when there is none) and opens the database
        /// (the device's SqlCeException when it cannot).
        /// </summary>
        public void Open()
        {
            DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
            builder.ConnectionString = m_strConnectionString;
            object path;
            builder.TryGetValue("Data source", out path);
            path = path ?? "";

            m_pipe.Open();
            try
            {
                m_db = new SqlCeDatabase(m_pipe, (string) path);
            }
            catch
            {
                m_pipe.Close();
                throw;
            }
        }

        public void Close()
        {
            m_pipe.Close();
            m_db = null;
        }

        public ConnectionState State
        {
            get
            {
                return m_db != null && m_pipe.IsOpen ? ConnectionState.Open : ConnectionState.Closed;
            }
        }

        public SqlCeDatabase Database
        {
            get
            {
                return m_db;
            }
        }
    }; // class SqlCeConnection
} // namespace Dallerex.DesktopSqlCe
