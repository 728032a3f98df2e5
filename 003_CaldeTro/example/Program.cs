using System;
using System.Collections.Generic;
using CaldeTro;

// Does a COM caller's part: builds the pair arrays through the service's own helpers and prints
// what Get or Post returns.
//   get BASEURI METHOD [-h name:value] [-q key:value] ...
//   post BASEURI METHOD BODY [-h name:value] [-q key:value] ...
class Program
{
    static int Main(string[] args)
    {
        bool post = args.Length > 0 && args[0] == "post";
        int first = post ? 4 : 3;
        if (args.Length < first || (args[0] != "get" && !post))
        {
            Console.Error.WriteLine("usage: get BASEURI METHOD [-h name:value] [-q key:value] ...\n" +
                                    "       post BASEURI METHOD BODY [-h name:value] [-q key:value] ...");
            return 2;
        }
        var headers = new List<string>();
        var query = new List<string>();
        for (int i = first; i + 1 < args.Length; i += 2)
        {
            (args[i] == "-h" ? headers : query).Add(args[i + 1]);
        }

        var service = new ApiProxyService();
        string[] headerArray = ToComArray(service, headers);
        string[] queryArray = ToComArray(service, query);
        Console.WriteLine(post
            ? service.Post(args[1], args[2], headerArray, queryArray, args[3])
            : service.Get(args[1], args[2], headerArray, queryArray));
        return 0;
    }

    static string[] ToComArray(ApiProxyService service, List<string> values)
    {
        string[] array = service.CreateEmptyStringArray(values.Count);
        for (int i = 0; i < values.Count; i++)
        {
            service.SetString(ref array, i, values[i]);
        }
        return array;
    }
}
