/*
 * Declares the dual COM interface the proxy class implements: HTTP GET and POST calls that return
 * a JSON envelope, and helpers for building and converting string and long arrays.
 */
using System;
using System.Runtime.InteropServices;

namespace CaldeTro.Interfaces
{
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IApiProxyService
    {
        string Get(string baseUri, string method, string[] headerPairCollection, string[] queryParameterPairCollection);

        string Post(string baseUri, string method, string[] headerPairCollection, string[] queryParameterPairCollection, String body);

        String[] CreateEmptyStringArray(int size);

        String GetString(String[] array, int index);

        /// <summary>
        /// Both setters take the array by ref so callers can receive the modified array.
        /// </summary>
        void SetString(ref String[] array, int index, String stringValue);

        Int64[] CreateZeroedIntegerArray(int size);

        Int64 GetInteger(Int64[] array, int index);

        void SetInteger(ref Int64[] array, int index, Int64 longValue);

        Int64 StringToLong(String longValue);

        String LongToString(Int64 longValue);
    }
}
