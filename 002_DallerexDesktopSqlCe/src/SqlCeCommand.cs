/*
 * Sends CommandText to the device over the pipe of an open SqlCeConnection and turns the answer
 * into either a row count or an in-memory SqlCeDataReader.
 */
using System.Data;

namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// One SQL statement run on the device through an open connection. The device's errors are
    /// thrown as SqlCeException.
    /// </summary>
    public class SqlCeCommand
    {
        private SqlCeConnection m_connection;
        private string m_strCommandText = "";
        private CommandType m_commandType = CommandType.Text;

        public SqlCeConnection Connection
        {
            get
            {
                return m_connection;
            }
            set
            {
                m_connection = value;
            }
        }

        public string CommandText
        {
            get
            {
                return m_strCommandText;
            }
            set
            {
                m_strCommandText = value;
            }
        }

        public CommandType CommandType
        {
            get
            {
                return m_commandType;
            }
            set
            {
                m_commandType = value;
            }
        }

        /// <summary>
        /// Returns the number of rows that the statement changed.
        /// </summary>
        public int ExecuteNonQuery()
        {
            Pipe pipe = OpenPipe();
            // The first Int32 of the Reply message is the count. Inside GetAnswer, a SetResults
            // answer throws SqlCeException, and a send that returned false throws PipeException.
            return pipe.GetAnswer(SqlCeApi.CommandExecute(pipe.PipePtr, m_strCommandText), CommandCode.Reply).ReadInt32();
        }

        public SqlCeDataReader ExecuteReader()
        {
            Pipe pipe = OpenPipe();
            // The reader parses the whole Rowset message in its constructor, so every row is in
            // memory once this returns.
            return new SqlCeDataReader(pipe.GetAnswer(SqlCeApi.CommandQuery(pipe.PipePtr, m_strCommandText), CommandCode.Rowset));
        }

        private Pipe OpenPipe()
        {
            // State is Open only while the connection holds a database and its pipe is open, so a
            // closed or never-opened connection fails here before anything is sent.
            if (m_connection.State != ConnectionState.Open)
            {
                throw new PipeException("Pipe not open.");
            }
            return m_connection.Database.Pipe;
        }
    }; // class SqlCeCommand
} // namespace Dallerex.DesktopSqlCe
