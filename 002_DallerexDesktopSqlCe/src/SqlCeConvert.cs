using System.Text;

namespace Dallerex.DesktopSqlCe
{
    public static class SqlCeConvert
    {
        /// <summary>
        /// Reads a NUL-padded UTF-16 field of nBytes bytes that starts at iOffset.
        /// </summary>
        public static string GetString(byte[] data, int iOffset, int nBytes)
        {
            string str = Encoding.Unicode.GetString(data, iOffset, nBytes);
            int iEnd = str.IndexOf('\0');
            return iEnd < 0 ? str : str.Substring(0, iEnd);
        }
    }
}
