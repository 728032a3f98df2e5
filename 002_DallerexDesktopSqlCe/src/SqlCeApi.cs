/*
 * Declares the native entry points of the DesktopSqlCeLink library that Pipe and the SqlCe classes
 * call. Each request takes the handle from PipeOpen, and a false return means the request was not
 * sent, which Pipe.GetAnswer reports as a PipeException.
 */
using System;
using System.Runtime.InteropServices;

namespace Dallerex.DesktopSqlCe
{
    /// <summary>
    /// The native link to the device. Every request takes the pipe handle first; answers come back
    /// as messages that Pipe reads.
    /// </summary>
    public static class SqlCeApi
    {
        private const string Link = "DesktopSqlCeLink";

        [DllImport(Link)]
        public static extern IntPtr PipeOpen();

        [DllImport(Link)]
        public static extern void PipeClose(IntPtr pipe);

        /// <summary>
        /// Pipe.WaitForAny passes -1 to wait for any message, and WaitFor passes a CommandCode
        /// value.
        /// </summary>
        [DllImport(Link)]
        public static extern bool PipeWait(IntPtr pipe, int code);

        /// <summary>
        /// Pipe.GetMessage calls this twice: first with a null buffer and size 0 to get the length,
        /// which is negative when nothing is pending, then with a buffer of that length.
        /// </summary>
        [DllImport(Link)]
        public static extern int PipeRead(IntPtr pipe, ref int code, byte[] buffer, int size);

        /// <summary>
        /// CharSet.Unicode marshals the string arguments here and below as UTF-16.
        /// </summary>
        [DllImport(Link, CharSet = CharSet.Unicode)]
        public static extern bool DatabaseOpen(IntPtr pipe, string strPath);

        [DllImport(Link, CharSet = CharSet.Unicode)]
        public static extern bool CommandExecute(IntPtr pipe, string strSql);

        [DllImport(Link, CharSet = CharSet.Unicode)]
        public static extern bool CommandQuery(IntPtr pipe, string strSql);

        [DllImport(Link, CharSet = CharSet.Unicode)]
        public static extern bool GetTableSchemaInfo(IntPtr pipe, string strTable);

        [DllImport(Link, CharSet = CharSet.Unicode)]
        public static extern IntPtr TableOpen(IntPtr pipe, string strTable, string strIndex, ref int iErr);

        [DllImport(Link, CharSet = CharSet.Unicode)]
        public static extern bool TableRename(IntPtr pipe, string strOld, string strNew);

        [DllImport(Link, CharSet = CharSet.Unicode)]
        public static extern bool IndexRename(IntPtr pipe, string strTable, string strOld, string strNew);

        [DllImport(Link, CharSet = CharSet.Unicode)]
        public static extern int RepairDatabase3(IntPtr pipe, string strSource, string strDest, int nOption);
    }
}
