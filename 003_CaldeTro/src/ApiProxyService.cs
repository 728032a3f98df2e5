/*
 * Exposes HTTP GET and POST calls to COM clients, along with helpers that let those clients build
 * and read the string and long arrays the calls take. Get and Post each turn "name:value" strings
 * into a query string and request headers. They send the request synchronously on a new HttpClient
 * and wrap the status code and raw response body in a small JSON envelope. Nothing is shared
 * between calls: every request creates and disposes its own client.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.InteropServices;
using System.Text;

namespace CaldeTro
{
    /// <summary>
    /// AutoDual exposes the class members to COM callers through both early and late binding.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ApiProxyService :
              Interfaces.IApiProxyService
    {
        /// <summary>
        /// Returns the response as JSON text, or the exception message as plain text if anything
        /// fails, so callers must tell the two apart by format.
        /// </summary>
        public string Get(string baseUri, string method, string[] headerPairCollection, string[] queryParameterPairCollection)
        {
            try
            {
                // Pairs without a colon are skipped, and only the text between the first and
                // second colon is used as the value; "page:2" and "size:10" yield
                // "page=2&size=10".
                string QueryParameterString = string.Empty;
                if (queryParameterPairCollection != null)
                    foreach (String QueryParameterPair in queryParameterPairCollection)
                    {
                        if (QueryParameterPair.Contains(":"))
                        {
                            if (string.IsNullOrEmpty(QueryParameterString))
                            {
                                QueryParameterString = QueryParameterPair.Split(':')[0] + "=" + QueryParameterPair.Split(':')[1];
                            }
                            else
                            {
                                QueryParameterString = QueryParameterString + "&" + QueryParameterPair.Split(':')[0] + "=" + QueryParameterPair.Split(':')[1];
                            }
                        }
                    }
                // The client is created and disposed within each call, so no headers carry over
                // between requests.
                using (var client = new HttpClient())
                {
                    // The method argument is appended to this base address as a relative path.
                    client.BaseAddress = new Uri(baseUri);
                    client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
                    if (headerPairCollection != null)
                    {
                        foreach (String HeaderPair in headerPairCollection)
                        {
                            if (HeaderPair.Contains(":"))
                            {
                                // An Authorization value must hold a scheme and a parameter
                                // separated by a space, so "Authorization:Bearer abc" sets scheme
                                // "Bearer" and parameter "abc".
                                if (HeaderPair.Split(':')[0] == "Authorization")
                                {
                                    String header = HeaderPair.Split(':')[1];
                                    client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue(header.Split(' ')[0], header.Split(' ')[1]);
                                }
                                else
                                {
                                    client.DefaultRequestHeaders.Add(HeaderPair.Split(':')[0], HeaderPair.Split(':')[1]);
                                }
                            }
                        }
                    }
                    // The "?" is always appended, so with no query pairs the path ends in a bare
                    // question mark; .Result blocks until the response arrives.
                    using (var response = client.GetAsync(method + "?" + QueryParameterString).Result)
                    {
                        // Attempting to read content - contains possible error message even for error status codes
                        String result = response.Content.ReadAsStringAsync().Result;
                        // The body is inserted without quoting, so it must already be JSON; an
                        // empty body becomes the JSON string "", giving for example
                        // {"httpStatus":404,"body":""}.
                        result = string.IsNullOrEmpty(result) ? "\"\"" : result;
                        return string.Format("{{\"httpStatus\":{0},\"body\":{1}}}", (int)response.StatusCode, result);  
                    }
                }
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        /// <summary>
        /// Works like Get, except it sends body as UTF-8 JSON content.
        /// </summary>
        public String Post(string baseUri, string method, string[] headerPairCollection, string[] queryParameterPairCollection, string body)
        {
            try
            {
                string QueryParameterString = string.Empty;
                if (queryParameterPairCollection != null)
                    foreach (String QueryParameterPair in queryParameterPairCollection)
                    {
                        if (QueryParameterPair.Contains(":"))
                        {
                            if (string.IsNullOrEmpty(QueryParameterString))
                            {
                                QueryParameterString = QueryParameterPair.Split(':')[0] + "=" + QueryParameterPair.Split(':')[1];
                            }
                            else
                            {
                                QueryParameterString = QueryParameterString + "&" + QueryParameterPair.Split(':')[0] + "=" + QueryParameterPair.Split(':')[1];
                            }
                        }
                    }
                using (var client = new HttpClient())
                {
                    client.BaseAddress = new Uri(baseUri);
                    client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
                    if (headerPairCollection != null)
                    {
                        foreach (String HeaderPair in headerPairCollection)
                        {
                            if (HeaderPair.Contains(":"))
                            {
                                if (HeaderPair.Split(':')[0] == "Authorization")
                                {
                                    String header = HeaderPair.Split(':')[1];
                                    client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue(header.Split(' ')[0], header.Split(' ')[1]);
                                }
                                else
                                {
                                    client.DefaultRequestHeaders.Add(HeaderPair.Split(':')[0], HeaderPair.Split(':')[1]);
                                }
                            }
                        }
                    }
                    using (var response = client.PostAsync(method + "?" + QueryParameterString, new StringContent(body, Encoding.UTF8, "application/json")).Result)
                    {
                        // Attempting to read content - contains possible error message even for error status codes
                        String result = response.Content.ReadAsStringAsync().Result;
                        result = string.IsNullOrEmpty(result) ? "\"\"" : result;
                        return string.Format("{{\"httpStatus\":{0},\"body\":{1}}}", (int)response.StatusCode, result);
                    }
                }
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }
        /// <summary>
        /// COM callers use these helpers to build arrays for the header and query arguments; string
        /// elements start as null.
        /// </summary>
        public string[] CreateEmptyStringArray(int size)
        {
            return new string[size];
        }

        public string GetString(string[] array, int index)
        {
            return array[index];
        }

        /// <summary>
        /// The array is passed by ref so the change reaches a COM caller's copy of the array.
        /// </summary>
        public void SetString(ref string[] array, int index, string stringValue)
        {
            array[index] = stringValue;
        }

        /// <summary>
        /// A negative size throws, and every element starts at zero.
        /// </summary>
        public long[] CreateZeroedIntegerArray(int size)
        {
            return new long[size];
        }

        /// <summary>
        /// An index outside the array throws IndexOutOfRangeException.
        /// </summary>
        public long GetInteger(long[] array, int index)
        {
            return array[index];
        }

        public void SetInteger(ref long[] array, int index, long longValue)
        {
            array[index] = longValue;
        }

        /// <summary>
        /// A null string gives 0, and text that is not an integer throws FormatException.
        /// </summary>
        public long StringToLong(string longValue)
        {
            return Convert.ToInt64(longValue);
        }
        public string LongToString(long longValue)
        {
            return longValue.ToString();
        }
    }
}
