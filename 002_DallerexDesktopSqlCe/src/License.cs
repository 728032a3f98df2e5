namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// The licence that a caller hands to SqlCeConnection: its holder's name and key.
    /// </summary>
    public class License
    {
        private string m_strName;
        private string m_strKey;

        public License(string strName, string strKey)
        {
            m_strName = strName;
            m_strKey = strKey;
        }

        public string Name
        {
            get
            {
                return m_strName;
            }
        }

        public string Key
        {
            get
            {
                return m_strKey;
            }
        }
    }; // class License
} // namespace Dallerex.DesktopSqlCe
